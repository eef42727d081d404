// Stand-in for OpenNETCF.Media.SystemSound of the outside OpenNETCF library: the device's sound
// volume (a wave-out volume word, left channel low, right channel high), kept here for the process.
namespace OpenNETCF.Media
{
    public static class SystemSound
    {
        private static int volume = -1;

        public static int GetVolume()
        {
            return volume;
        }

        public static void SetVolume(int newVolume)
        {
            volume = newVolume;
        }
    }
}
