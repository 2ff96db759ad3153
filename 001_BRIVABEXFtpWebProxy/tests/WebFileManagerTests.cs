/*
 * xUnit tests of WebFileManager against the local file service. xUnit builds a new class instance
 * for every test, so the constructor re-points the shared singleton at SRV1 each time and creates
 * a fresh local temp folder, while each instance also gets its own remote folder under "tests/".
 */
using System;
using System.IO;
using System.Linq;
using BRIVABEX.FtpWebProxy;
using Xunit;

// Against the file service stand-in (scripts/servers.sh start).
public class WebFileManagerTests
{
    /// <summary>
    /// The same singleton object in every test; only the constructor's Initialize call decides its
    /// server.
    /// </summary>
    readonly WebFileManager files = WebFileManager.GetInstance();
    /// <summary>
    /// The "N" format gives 32 hex digits without hyphens, so each test instance works in a remote
    /// folder no other test touches.
    /// </summary>
    readonly string dir = "tests/" + Guid.NewGuid().ToString("N");
    readonly string local = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

    public WebFileManagerTests()
    {
        files.Initialize(new HostHelper().FindMatchingHost("srv1.files.example"));
        Directory.CreateDirectory(local);
    }

    [Fact]
    public void FindMatchingHostMapsNameToServer()
    {
        // Passes only where software.example resolves first to the same address as
        // srv1.files.example.
        Assert.Equal(WebFileManager.Servers.SRV1, new HostHelper().FindMatchingHost("software.example"));
        Assert.Throws<Exception>(() => new HostHelper().FindMatchingHost("no-such-host.invalid"));
    }

    [Fact]
    public void UploadThenDownloadGivesTheSameBytes()
    {
        // 5000 bytes (i*7 truncated to a byte) fill four 1024-byte buffers plus 904 bytes, which
        // exercises the copy loops across several chunks and a partial last one.
        var bytes = Enumerable.Range(0, 5000).Select(i => (byte)(i * 7)).ToArray();
        File.WriteAllBytes(Path.Combine(local, "up.bin"), bytes);
        files.TransferFile(Path.Combine(local, "up.bin"), dir + "/up.bin", true);
        files.TransferFile(Path.Combine(local, "down.bin"), dir + "/up.bin", false);
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(local, "down.bin")));
    }

    [Fact]
    public void ListSizeCreateAndDelete()
    {
        Assert.True(files.CreateDirectory(dir + "/sub"));
        File.WriteAllText(Path.Combine(local, "a.txt"), "12345");
        files.TransferFile(Path.Combine(local, "a.txt"), dir + "/sub/a.txt", true);
        files.TransferFile(Path.Combine(local, "a.txt"), dir + "/sub/b.dat", true);
        // Both files exist, but the "*.txt" mask lets only a.txt through.
        Assert.Equal(new[] { "a.txt" }, files.GetRemoteFileList(dir + "/sub", "*.txt"));
        Assert.Equal(5, files.GetRemoteFileSize(dir + "/sub/a.txt"));
        Assert.True(files.DeleteRemoteFile(dir + "/sub/a.txt"));
        // Deleting the same file a second time must give false.
        Assert.False(files.DeleteRemoteFile(dir + "/sub/a.txt"));
        Assert.Equal(new[] { "b.dat" }, files.GetRemoteFileList(dir + "/sub", "*"));
        // many calls in a row, each releasing its connection
        for (int i = 0; i < 5; i++)
        {
            Assert.Single(files.GetRemoteFileList(dir + "/sub", "*"));
            Assert.Equal(5, files.GetRemoteFileSize(dir + "/sub/b.dat"));
            Assert.True(files.CreateDirectory(dir + "/sub"));
            Assert.False(files.DeleteRemoteFile(dir + "/sub/none.dat"));
        }
    }

    [Fact]
    public void ErrorPaths()
    {
        File.WriteAllText(Path.Combine(local, "x.txt"), "x");
        files.TransferFile(Path.Combine(local, "x.txt"), dir + "/x.txt", true);
        // overwrite = false with the local file there already
        var e = Assert.Throws<Exception>(() => files.TransferFile(Path.Combine(local, "x.txt"), dir + "/x.txt", false, false));
        // Thrown locally by TransferDownloadFile before any request, because x.txt already exists.
        Assert.Contains("already exists", e.Message);
        // overwrite = false with the remote file there already
        Assert.Throws<Exception>(() => files.TransferFile(Path.Combine(local, "x.txt"), dir + "/x.txt", true, false));
        // a missing remote file
        Assert.Throws<Exception>(() => files.TransferFile(Path.Combine(local, "missing.txt"), dir + "/missing.txt", false));
    }
}
