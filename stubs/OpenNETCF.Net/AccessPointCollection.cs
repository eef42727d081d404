// Stands in for OpenNETCF.Net's AccessPointCollection, and for the wireless radio behind it: the
// access points an adapter hears are the lines of the text file \Windows\wlan.txt in the CE root
// (WINCE_ROOT/Windows/wlan.txt here) that name that adapter, in the file's order, one a line:
//   adapter,access point name,signal strength in dBm      e.g.  eth0,HomeNet,-45
// No file, or no line for an adapter: it hears none.
using System.Collections.ObjectModel;
using System.IO;

namespace OpenNETCF.Net
{
    public class AccessPointCollection : Collection<AccessPoint>
    {
        internal AccessPointCollection(string adapter)
        {
            if (!File.Exists("\\Windows\\wlan.txt"))
            {
                return;
            }
            foreach (string line in File.ReadAllLines("\\Windows\\wlan.txt"))
            {
                string[] f = line.Split(',');
                if (f.Length == 3 && f[0] == adapter)
                {
                    Add(new AccessPoint(f[1], int.Parse(f[2])));
                }
            }
        }
    }
}
