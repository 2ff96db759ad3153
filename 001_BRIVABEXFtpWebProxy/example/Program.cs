using System;
using System.IO;
using BRIVABEX.FtpWebProxy;

// Uploads a file to the file service, lists the folder, reads the size back and downloads it again.
//   mono Example.exe <host, e.g. srv1.files.example> <local file> <remote folder>
class Program
{
    static void Main(string[] args)
    {
        var files = WebFileManager.GetInstance();
        files.Initialize(new HostHelper().FindMatchingHost(args[0]));
        string name = Path.GetFileName(args[1]), remote = args[2] + "/" + name;
        files.CreateDirectory(args[2]);
        files.TransferFile(args[1], remote, true);
        Console.WriteLine("Files in " + args[2] + ": " + string.Join(", ", files.GetRemoteFileList(args[2], "*")));
        Console.WriteLine(name + ": " + files.GetRemoteFileSize(remote) + " bytes");
        files.TransferFile(args[1] + ".copy", remote, false);
        Console.WriteLine("Downloaded to " + args[1] + ".copy");
    }
}
