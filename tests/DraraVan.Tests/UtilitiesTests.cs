/*
 * Checks standalone helpers: ISO date formatting and arithmetic, building list-creation URLs,
 * splitting member strings, parsing size strings, that fetching a file icon leaves no temporary
 * file behind, and how the logger encodes a message in its file.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using DraraVan.Utilities;
using Xunit;

public class UtilitiesTests
{
    [Fact]
    public void ISODateTime_FormatsAndCompares()
    {
        var d = new ISODateTime(new DateTime(2024, 3, 5, 7, 8, 9));
        Assert.Equal("2024-03-05T07:08:09Z", d.ToZuluString());
        // The date-only format keeps the day and sets the time to midnight with a Z suffix.
        Assert.Equal("2024-03-05T00:00:00Z", SharePoint.ToDateOnlyFormat(d.DateTime));
        Assert.Equal("2024-03-05 07:08:09", d.ToSharePointZuluString());
        // ToString may end in Z or in a numeric offset, so the pattern accepts either.
        Assert.Matches(@"^2024-03-05T07:08:09(Z|[+-]\d\d:\d\d)$", d.ToString());

        var later = new ISODateTime(new DateTime(2024, 3, 5, 9, 8, 9));
        Assert.True(later > d && d < later && d != later);
        Assert.Equal(2.0, (later - d).Hours);
        // Duration(2) equals the two hours between 07:08:09 and 09:08:09.
        Assert.True(d + new Duration(2) == later);
        Assert.True(later - new Duration(2) == d && d.DateTime.Hour == 7 && later.DateTime.Hour == 9);
    }

    [Fact]
    public void SharePoint_BuildCreateUri_AndMemberStrings()
    {
        var list = new Uri("http://host/sites/team/Documents/");
        // A missing leading slash is added to the folder, true appends Type=1, and a blank folder
        // drops RootFolder altogether.
        Assert.Equal("http://host/sites/team/Documents/?RootFolder=/sites/team/Documents/A", SharePoint.BuildCreateUri(list, "sites/team/Documents/A", false).ToString());
        Assert.Equal("http://host/sites/team/Documents/?RootFolder=/A&Type=1", SharePoint.BuildCreateUri(list, "/A", true).ToString());
        Assert.Equal("http://host/sites/team/Documents/?Type=1", SharePoint.BuildCreateUri(list, " ", true).ToString());
        Assert.Null(SharePoint.BuildCreateUri(null, "A", false));

        // "7;#Ann Archer" is split at ";#" into the id "7" and the display name.
        Assert.Equal("7", SharePoint.ParseSPMemberToID("7;#Ann Archer"));
        Assert.Equal("Ann Archer", SharePoint.ParseSPMemberToDisplayName("7;#Ann Archer"));
    }

    [Fact]
    public void Size_ParsesWidthByHeight()
    {
        var size = new Size("640x480");
        Assert.True(size.IsValid);
        Assert.Equal(new[] { 640, 480 }, new[] { size.Width, size.Height });
        Assert.False(new Size("640").IsValid);
    }

    [Fact]
    public void FileIcon_LeavesNoTemporaryFileBehind()
    {
        // A random extension means no file of that kind exists beforehand, so any match afterwards
        // comes from the icon lookup.
        string extension = "icon" + Guid.NewGuid().ToString("N").Substring(0, 8);
        using (OSImages.GetFileIcon(extension)) { }
        Assert.Empty(Directory.GetFiles(Path.GetTempPath(), "*." + extension));
    }

    [Fact]
    public void Logger_AppendsToItsFile()
    {
        string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Elnerex", "DalnoRix", "18", "DalnoRix Explorer for SharePoint", "logs", "DraraVan.log");
        string text = "logged " + Guid.NewGuid();
        Logger.LogMessage(text);
        // The message is stored as the Base64 of its UTF-16 bytes inside CDATA, so the test
        // encodes its text the same way to find its line.
        Assert.Contains("<Message><![CDATA[" + Convert.ToBase64String(Encoding.Unicode.GetBytes(text)) + "]]></Message>", File.ReadAllLines(file));
    }
}
