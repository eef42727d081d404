// Stands in for OpenNETCF.Net's AccessPoint: one access point that the radio stand-in hears
// (AccessPointCollection), its name and signal strength.
namespace OpenNETCF.Net
{
    public class AccessPoint
    {
        private string name;
        private int signal;

        internal AccessPoint(string name, int signal)
        {
            this.name = name;
            this.signal = signal;
        }

        public string Name
        {
            get { return name; }
        }

        public int SignalStrengthInDecibelMilliwatts
        {
            get { return signal; }
        }
    }
}
