/// <summary>
/// Installs ImageViewer by detecting resolution, extracting its script, config and image, adding a
/// menu entry to every menu, copying app icons into each art folder, then closing the install log.
/// </summary>
public class Install
{
    public static string TName = "ImageViewer";

	public static void Main()
	{
		API.CheckResolution();
		API.SaveEResource("ipkg.ImageViewer.sos", @"bin\", 0, "");
		API.SaveEResource("ipkg." + API.VGA + ".ImageViewer.conf", @"usr\", 0, "");
		API.SaveEResource("ipkg." + API.VGA + ".1010.png", @"usr\ImageViewer\", 0, "");
		API.SyncMenu("ScreenCapture.ln");			
		API.SyncResource("ipkg." + API.VGA + ".app.1104.png", @"\app\", ".app.");
		API.SyncResource("ipkg." + API.VGA + ".app.2.1104.png", @"\app\2\", ".app.2.");
		API.Remove();
	}
}
