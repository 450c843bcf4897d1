using System;
using System.Diagnostics;
using System.IO;
using System.Text;

// Plays the browser extension: starts the Read The Web host from its folder, writes each request
// as length-prefixed JSON to its standard input and prints the length-prefixed replies. When no
// Welnemex 3000 install is registered, the host's folder is registered as the install, since the
// host looks the install up before it starts the main app (here its simulator); that entry is
// removed again at the end.
class Program
{
    static readonly string[] Requests =
    {
        "{\"action\":\"GetApiInfo\",\"messageId\":\"1\"}",
        "{\"action\":\"GetAuthenticationMethod\",\"messageId\":\"2\"}",
        "{\"action\":\"Authenticate\",\"messageId\":\"3\",\"data\":{\"username\":\"reader\",\"password\":\"secret\"}}",
        "{\"action\":\"GetDefinition\",\"messageId\":\"4\",\"data\":{\"text\":\"photosynthesis\"}}",
        "{\"action\":\"GetSpeech\",\"messageId\":\"5\",\"data\":{\"text\":\"Read this sentence aloud.\"}}",
        "{\"action\":\"Cancel\",\"messageId\":\"6\"}",
        "{\"action\":\"Fly\",\"messageId\":\"7\"}",
    };

    static void Main(string[] args)
    {
        string hostFolder = Path.GetFullPath(args[0]);
        const string installKey = @"SOFTWARE\DALNELIO\Welnemex 3000\Installed";
        bool registered;
        using (var installed = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(installKey))
            if (registered = string.IsNullOrEmpty(installed.GetValue("ProgramPath") as string))
                installed.SetValue("ProgramPath", hostFolder);
        var start = new ProcessStartInfo("mono", "K3LocalReadTheWebHost.exe")
        {
            WorkingDirectory = hostFolder,
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardOutput = true
        };
        using (Process host = Process.Start(start))
        {
            Stream input = host.StandardInput.BaseStream, output = host.StandardOutput.BaseStream;
            foreach (string request in Requests)
            {
                Console.WriteLine("-> " + request);
                byte[] bytes = Encoding.UTF8.GetBytes(request);
                input.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
                input.Write(bytes, 0, bytes.Length);
                input.Flush();
                Console.WriteLine("<- " + ReadReply(output));
            }
            input.Close();
            host.WaitForExit(10000);
        }
        if (registered)
            using (var installed = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(installKey))
                installed.DeleteValue("ProgramPath");
    }

    static string ReadReply(Stream output)
    {
        byte[] length = ReadBytes(output, 4);
        return length == null ? "(no reply)" : Encoding.UTF8.GetString(ReadBytes(output, BitConverter.ToInt32(length, 0)));
    }

    static byte[] ReadBytes(Stream stream, int count)
    {
        var bytes = new byte[count];
        for (int read = 0, n; read < count; read += n)
            if ((n = stream.Read(bytes, read, count - read)) == 0) return null;
        return bytes;
    }
}
