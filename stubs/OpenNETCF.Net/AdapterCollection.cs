// Stands in for OpenNETCF.Net's AdapterCollection: the device's network adapters, here this
// machine's, as System.Net.NetworkInformation lists them and in its order.
using System.Collections.ObjectModel;
using System.Net.NetworkInformation;

namespace OpenNETCF.Net
{
    public class AdapterCollection : Collection<Adapter>
    {
        public AdapterCollection()
        {
            foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
            {
                Add(new Adapter(ni));
            }
        }
    }
}
