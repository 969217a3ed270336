using System;
using System.Diagnostics;
using System.IO;
using GARMETRO.DocAth.Helper;
using Xunit;

// Uploads through the helper as the example uses it, against the document-attachment service
// stand-in that stubs/services.sh starts, with its data file stubs/DocAttachService/config.txt.
// Its components upload as "nobody" to \\tmp\docath\share\in, that is /tmp/docath/share/in here.
public class UploadTests
{
    /// <summary>
    /// The trailing slash lets Share + name form a file path directly.
    /// </summary>
    const string Share = "/tmp/docath/share/in/";
    /// <summary>
    /// The folder and file names are unique for each instance, so tests that write into the one
    /// share do not collide; "N" gives 32 hex digits with no hyphens.
    /// </summary>
    readonly string source = Path.Combine(Path.GetTempPath(), "docath-" + Guid.NewGuid().ToString("N"));
    readonly string name = Guid.NewGuid().ToString("N") + ".txt";

    public UploadTests()
    {
        Directory.CreateDirectory(Share);
        Directory.CreateDirectory(source);
        // The folders are created by the test user, so they are opened to everyone; otherwise the
        // upload account "nobody" could not write into them.
        Shell("chmod", "777 /tmp/docath/share " + Share);
    }

    static string Shell(string command, string arguments)
    {
        // Standard output is redirected so that what stat prints can be returned. Reading it to
        // the end before WaitForExit keeps a full pipe from blocking the child process.
        var process = Process.Start(new ProcessStartInfo(command, arguments) { UseShellExecute = false, RedirectStandardOutput = true });
        string output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        // Trim drops the trailing newline, so stat's output compares equal to "nobody".
        return output.Trim();
    }

    GarmetroDocAthHelper Helper(string component, string option = null, string content = "one") 
    {
        // Each call rewrites the same source file, so a second helper in one test uploads new
        // content under the same name.
        File.WriteAllText(Path.Combine(source, name), content);
        return new GarmetroDocAthHelper
        {
            DocAttachWebServiceURL = "http://localhost:8733/DocAttach",
            User = "alice", ComponentId = component, Ouid = "1", Protocol = "file",
            SourcePath = source, FileName = name, ActionIfFileExists = option,
        };
    }

    [Fact]
    public void OverwriteReplacesAnExistingFileUnderTheUploadAccount()
    {
        Assert.True(Helper("DOCS").UploadDocument());
        Assert.True(Helper("DOCS", content: "two").UploadDocument());
        Assert.Equal("two", File.ReadAllText(Share + name));
        // stat -c %U prints the owner's name, which shows the file was written as the configured
        // upload account and not as the test user.
        Assert.Equal("nobody", Shell("stat", "-c %U " + Share + name));

        // An account named without a domain part logs on as it is.
        Assert.True(Helper("DOCS_PLAIN", content: "three").UploadDocument());
        Assert.Equal("three", File.ReadAllText(Share + name));
    }

    [Fact]
    public void AppendAndRefuseMeetAnExistingFileAndAGivenDestinationIsUsed()
    {
        Helper("DOCS").UploadDocument();
        Assert.True(Helper("DOCS_AP", content: "two").UploadDocument());
        // With the append option, a second file whose name starts with the same base name sits
        // beside the first. The count is 2, and the original keeps "one".
        Assert.Equal(2, Directory.GetFiles(Share, Path.GetFileNameWithoutExtension(name) + "*").Length);
        Assert.Equal("one", File.ReadAllText(Share + name));

        // Assert.Throws matches the exact type, so the helper must throw a plain Exception here.
        var refused = Assert.Throws<Exception>(() => Helper("DOCS_RE").UploadDocument());
        Assert.Equal("File is already exists in the Destination folder.", refused.Message);

        var helper = Helper("DOCS");
        // The UNC-style path \\tmp\docath\share lands in /tmp/docath/share on this machine, one
        // folder above the configured destination.
        helper.Actual_Dest_path = @"\\tmp\docath\share";
        Assert.True(helper.UploadDocument());
        Assert.True(File.Exists("/tmp/docath/share/" + name));
    }

    /// <summary>
    /// The rows give the component, the caller's option and the expected result. For example,
    /// DOCS_US with a null caller option leaves "US", because the configured value stands when the
    /// caller gave none.
    /// </summary>
    [Theory]
    [InlineData("DOCS_AP", "re", "ap")]
    [InlineData("DOCS_US", "re", "re")]
    [InlineData("DOCS_US", null, "US")]
    [InlineData("DOCS_NONE", "ov", "ov")]
    public void ConfigOptionWinsUnlessUsAndTheCallerGaveOne(string component, string callers, string expected)
    {
        var helper = Helper(component, callers);
        // GetConfig is called directly with server type "http"; the five empty strings fill its
        // remaining arguments.
        helper.GetConfig(component, "http", "", "", "", "", "");
        Assert.Equal(expected, helper.ActionIfFileExists);
    }

    [Fact]
    public void NoOverwriteOptionAtAllThrows()
    {
        Assert.Equal("Overwrite Option is not specified", Assert.Throws<Exception>(() => Helper("DOCS_NONE").UploadDocument()).Message);
    }

    [Theory]
    [InlineData("User", "User name is not specified")]
    [InlineData("ComponentId", "Component Name is not specified")]
    [InlineData("Ouid", "OU Id is not specified")]
    [InlineData("Protocol", "Protocol is not specified")]
    [InlineData("FileName", "File Name is not specified")]
    [InlineData("SourcePath", "Source Path is not specified")]
    public void EachRequiredPropertyIsChecked(string property, string message)
    {
        var helper = Helper("DOCS");
        // Reflection sets one named property to "" per row, so a single test covers each
        // required-field message.
        typeof(GarmetroDocAthHelper).GetProperty(property).SetValue(helper, "");
        Assert.Equal(message, Assert.Throws<Exception>(() => helper.UploadDocument()).Message);
    }

    [Fact]
    public void ProtocolsAccountsAndSourcesAreRefused()
    {
        var ftp = Helper("DOCS");
        ftp.Protocol = "FTP";
        Assert.Equal("FTP sharing will be implemented later.", Assert.Throws<Exception>(() => ftp.UploadDocument()).Message);

        var other = Helper("DOCS");
        other.Protocol = "http";
        // An unknown protocol makes UploadDocument return false instead of throwing.
        Assert.False(other.UploadDocument());

        Assert.Equal("User has no rights to perform the operation.", Assert.Throws<Exception>(() => Helper("DOCS_NOUSER").UploadDocument()).Message);
        Assert.Equal("User has no rights to perform the operation.", Assert.Throws<Exception>(() => Helper("DOCS_NOACCOUNT").UploadDocument()).Message);

        var missing = Helper("DOCS");
        missing.FileName = "missing.txt";
        Assert.Equal("Source File does not exist!", Assert.Throws<Exception>(() => missing.UploadDocument()).Message);
        // The failed upload leaves nothing in the share.
        Assert.False(File.Exists(Share + "missing.txt"));
    }
}
