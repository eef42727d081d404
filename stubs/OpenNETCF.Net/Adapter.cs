// Stands in for OpenNETCF.Net's Adapter: one network adapter of this machine (its name and IPv4
// address from System.Net.NetworkInformation) and the access points its radio hears, which come
// from the radio stand-in (AccessPointCollection).
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace OpenNETCF.Net
{
    public class Adapter
    {
        private NetworkInterface ni;

        internal Adapter(NetworkInterface ni)
        {
            this.ni = ni;
        }

        public string Name
        {
            get { return ni.Name; }
        }

        public string CurrentIpAddress
        {
            get
            {
                foreach (UnicastIPAddressInformation a in ni.GetIPProperties().UnicastAddresses)
                {
                    if (a.Address.AddressFamily == AddressFamily.InterNetwork)
                    {
                        return a.Address.ToString();
                    }
                }
                return "0.0.0.0";
            }
        }

        // Each read is a new scan.
        public AccessPointCollection NearbyAccessPoints
        {
            get { return new AccessPointCollection(Name); }
        }

        // The name is what a combo box of adapters shows.
        public override string ToString()
        {
            return Name;
        }
    }
}
