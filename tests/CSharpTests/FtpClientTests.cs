/*
 * Checks the FTP client against a live server: uploaded bytes must come back unchanged in passive
 * and active mode, an empty file must stay empty, a bad password must fail, and a missing file or
 * directory must throw. Each test makes its own client, logs in, and uses fresh random remote
 * names so tests and repeated runs do not clash.
 */
using System;
using System.IO;
using CyveNix;
using Xunit;

// Runs against the FTP server that the test script starts on 127.0.0.1:2121 (user tester).
public class FtpClientTests {

    private const string HOST = "127.0.0.1:2121";

    /// <summary>
    /// Seed 1 gives the same 10000 bytes on every run. Downloading into a second file and comparing
    /// it with the array proves the transfer left no byte changed.
    /// </summary>
    private static void RoundTrip(bool pPassive) {
        string lDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(lDir);
        byte[] lBytes = new byte[10000];
        new Random(1).NextBytes(lBytes);
        File.WriteAllBytes(Path.Combine(lDir, "up.bin"), lBytes);
        string lRemote = Guid.NewGuid().ToString("N") + ".bin";

        // The flag picks passive or active data connections, and the rest of the round trip is the
        // same in both.
        FtpClient lClient = new FtpClient(HOST, pPassive);
        Assert.True(lClient.Login("tester", "secret"));
        lClient.UploadFile(Path.Combine(lDir, "up.bin"), lRemote);
        lClient.DownloadFile(lRemote, Path.Combine(lDir, "down.bin"));
        lClient.Logoff();
        lClient.Close();
        Assert.Equal(lBytes, File.ReadAllBytes(Path.Combine(lDir, "down.bin")));
        Directory.Delete(lDir, true);
    }

    [Fact]
    public void PassiveUploadComesBackByteForByte() {
        RoundTrip(true);
    }

    [Fact]
    public void ActiveUploadComesBackByteForByte() {
        RoundTrip(false);
    }

    [Fact]
    public void EmptyFileIsStored() {
        // GetTempFileName creates a zero-length file, so this uploads an empty file.
        string lLocal = Path.GetTempFileName();
        string lRemote = Guid.NewGuid().ToString("N") + ".txt";
        FtpClient lClient = new FtpClient(HOST, true);
        Assert.True(lClient.Login("tester", "secret"));
        lClient.UploadFile(lLocal, lRemote);
        // Filling the local file first proves that the download truncates it back to zero bytes
        // rather than leaving the old content.
        File.WriteAllText(lLocal, "not empty");
        lClient.DownloadFile(lRemote, lLocal);
        Assert.Equal(0, new FileInfo(lLocal).Length);
        // In FTP, 226 means the transfer completed and the data connection closed.
        Assert.StartsWith("226", lClient.LastResponse);
        File.Delete(lLocal);
    }

    [Fact]
    public void WrongPasswordGivesFalse() {
        FtpClient lClient = new FtpClient(HOST, true);
        Assert.False(lClient.Login("tester", "wrong"));
        // In FTP, 530 means not logged in. Login reports this as false instead of throwing.
        Assert.StartsWith("530", lClient.LastResponse);
    }

    [Fact]
    public void MissingFileThrowsAndFreesTheLocalFile() {
        string lLocal = Path.GetTempFileName();
        FtpClient lClient = new FtpClient(HOST, true);
        Assert.True(lClient.Login("tester", "secret"));
        Assert.ThrowsAny<Exception>(() => lClient.DownloadFile("no-such-file.bin", lLocal));
        // Opening with FileShare.None fails if DownloadFile left its local stream open after the
        // error.
        new FileStream(lLocal, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close();
        File.Delete(lLocal);
    }

    [Fact]
    public void MissingDirectoryThrows() {
        FtpClient lClient = new FtpClient(HOST, true);
        Assert.True(lClient.Login("tester", "secret"));
        // Assert.Throws needs exactly System.Exception, not a subclass.
        Exception lError = Assert.Throws<Exception>(() => lClient.ChangeCurrentDirectory("no-such-dir"));
        Assert.Contains("[Unable to change directory]", lError.Message);
    }
}
