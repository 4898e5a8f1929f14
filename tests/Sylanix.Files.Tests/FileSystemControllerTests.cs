using System;
using System.IO;
using System.Text;
using System.Web;
using Sylanix.Files;
using Xunit;

public class FileSystemControllerTests
{
    [Fact]
    public void PrepareDirectoryAndFileNameBelowTheApplicationRoot()
    {
        var response = AspNetRequest.Run(unused =>
        {
            string made = FileSystemController.PrepareDirectory("/Prepared/").FullName;
            string found = FileSystemController.PrepareDirectory("/Prepared/").FullName;
            DateTime before = DateTime.Now;
            string withExtension = FileSystemController.PrepareFile("Year end report", "docx", "/Prepared/").FullName;
            string withoutExtension = FileSystemController.PrepareFile("Year end", "/Prepared/").FullName;
            DateTime after = DateTime.Now;
            return string.Join("|", made, found, withExtension, withoutExtension,
                Stamp(before), Stamp(after), HttpContext.Current.Server.MapPath("."));
        });
        string[] v = response.Value.Split('|');
        string folder = Path.Combine(AspNetRequest.AppRoot, "Prepared") + "/";
        Assert.Equal(AspNetRequest.AppRoot + "/", v[6]);
        Assert.Equal(folder, v[0]);
        Assert.Equal(folder, v[1]);
        Assert.True(Directory.Exists(folder));
        Assert.Contains(v[2], new[] { folder + "Year_end_report_" + v[4] + ".docx", folder + "Year_end_report_" + v[5] + ".docx" });
        Assert.Contains(v[3], new[] { folder + "Year_end_" + v[4], folder + "Year_end_" + v[5] });
        Assert.False(File.Exists(v[2]));
    }

    private static string TempFolder()
    {
        return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
    }

    private static string Stamp(DateTime t)
    {
        return t.ToLongDateString() + "_" + t.ToLongTimeString().Replace(":", "_");
    }

    [Theory]
    [InlineData("pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation", true)]
    [InlineData("ppt", "application/vnd.ms-powerpoint", true)]
    [InlineData("doc", "application/msword", true)]
    [InlineData("docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document", true)]
    [InlineData("xls", "application/vnd.ms-excel", true)]
    [InlineData("xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", true)]
    [InlineData("csv", "text/plain", false)]
    public void DownloadSendsTheFileAsAttachmentAndDeletesItWhenAsked(string extension, string contentType, bool delete)
    {
        string file = Path.Combine(TempFolder(), "Sales, 'Q1' 2026." + extension);
        File.WriteAllBytes(file, new byte[] { 0x50, 0x4B, 0x03, 0x04, 0x00, 0xFF });
        AspNetResponse response = delete
            ? AspNetRequest.Run(path => { FileSystemController.Download(path, true); return null; }, file)
            : AspNetRequest.Run(path => { FileSystemController.Download(path, false); return null; }, file);

        Assert.Equal(200, response.Status);
        Assert.Equal("attachment; filename=\"Sales___Q1__2026." + extension + "\"", response.Header("Content-Disposition"));
        Assert.StartsWith(contentType, response.Header("Content-Type"));
        Assert.Equal(new byte[] { 0x50, 0x4B, 0x03, 0x04, 0x00, 0xFF }, response.Body);
        Assert.Equal(!delete, File.Exists(file));
        Directory.Delete(Path.GetDirectoryName(file), true);
    }

    [Fact]
    public void FileAsOutputStreamGivesTheResponseStreamWithAttachmentHeadersAndDeleteRemovesTheFile()
    {
        string file = Path.Combine(TempFolder(), "Monthly sales.xls");
        File.WriteAllText(file, "kept until deleted");
        var response = AspNetRequest.Run(path =>
        {
            Stream output = FileSystemController.FileAsOutputStream(path);
            byte[] bytes = File.ReadAllBytes(path);
            output.Write(bytes, 0, bytes.Length);
            FileSystemController.Delete(path);
            return null;
        }, file);

        Assert.Equal("attachment; filename=Monthly_sales.xls", response.Header("Content-Disposition"));
        Assert.StartsWith("application/vnd.ms-excel", response.Header("Content-Type"));
        Assert.Equal("kept until deleted", Encoding.ASCII.GetString(response.Body));
        Assert.False(File.Exists(file));
        Directory.Delete(Path.GetDirectoryName(file));
    }
}
