/*
 * Checks that running bios.vga writes bin\plugins.lst with one "Class.Name:File.sos" line per
 * plugin class. A .sos file that is no assembly must be reported in a message box and left out of
 * the list.
 */
using System.IO;
using Xunit;

public class ScannerTests : TreeTest
{
    [Fact]
    public void ListsEachPluginClassWithItsFile()
    {
        File.Delete(Tree.File(@"bin\plugins.lst"));
        Assert.Equal(0, Tree.Run(@"bin\bios.vga"));
        string[] lines = File.ReadAllLines(Tree.File(@"bin\plugins.lst"));
        Assert.Contains("Settings.About:Settings.sos", lines);
        // Every line must be a dotted class name, a colon and a .sos file name, with nothing else.
        Assert.All(lines, l => Assert.Matches(@"^\w+\.\w+:\w+\.sos$", l));
    }

    [Fact]
    public void ReportsAndSkipsAFileThatIsNoAssembly()
    {
        File.WriteAllText(Tree.File(@"bin\Broken.sos"), "not an assembly");
        try
        {
            using (Boxes boxes = new Boxes())
            {
                // BIOS.Main is run in process here so that Boxes can catch the error box it shows.
                BIOS.Main();
                Assert.Contains(boxes.Seen, t => t.StartsWith("Error Loading Plugins - ") && t.EndsWith("Broken.sos"));
            }
            string[] lines = File.ReadAllLines(Tree.File(@"bin\plugins.lst"));
            Assert.Contains("Settings.About:Settings.sos", lines);
            Assert.DoesNotContain(lines, l => l.Contains("Broken"));
        }
        finally
        {
            File.Delete(Tree.File(@"bin\Broken.sos"));
        }
    }
}
