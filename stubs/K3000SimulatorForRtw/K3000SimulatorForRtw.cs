// Stand-in for the main app (Welnemex 3000) that the Read The Web host starts and talks to over
// TCP when its UseK3Simulator setting is on. It reads the host's ports from the host's app.config
// beside it, reports its login (with its process id) to the host, then answers each request the
// host sends: authentication (answered, and its outcome reported again as an AuthChanged event,
// the way the host reads a login), a definition and speech for the text sent (computed from that
// text, with no dictionary or voice behind them).
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

class K3000SimulatorForRtw
{
    const string Eof = "<EOF>";
    static int servicePort = 11000, hostPort = 11100;
    static string user = string.Empty, password = string.Empty;

    static void Main(string[] args)
    {
        for (int i = 0; i + 1 < args.Length; i++)
        {
            if (args[i] == "-user") user = args[i + 1];
            if (args[i] == "-pwd") password = args[i + 1];
        }
        ReadPorts(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "K3LocalReadTheWebHost.exe.config"));

        var listener = new TcpListener(IPAddress.IPv6Any, servicePort);
        listener.Server.DualMode = true;
        listener.Start();
        Send(new JObject { ["eventId"] = "AuthChanged", ["data"] = AuthData() });

        // Ends by itself once the host has been silent for ten minutes.
        while (listener.Server.Poll(600 * 1000 * 1000, SelectMode.SelectRead))
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                JObject request = JObject.Parse(Receive(client.GetStream()));
                Send(Answer(request));
                if ((string)request["action"] == "Authenticate")
                    Send(new JObject { ["eventId"] = "AuthChanged", ["data"] = AuthData() });
            }
        }
    }

    static void ReadPorts(string configFile)
    {
        if (!File.Exists(configFile))
            return;
        foreach (XElement setting in XDocument.Load(configFile).Descendants("appSettings").Elements("add"))
        {
            if ((string)setting.Attribute("key") == "K3ServicePort") servicePort = (int)setting.Attribute("value");
            if ((string)setting.Attribute("key") == "K3RtwHostPort") hostPort = (int)setting.Attribute("value");
        }
    }

    // A user given on the command line needs a password.
    static JObject AuthData()
    {
        bool authenticated = user.Length == 0 || password.Length > 0;
        return new JObject
        {
            ["authenticated"] = authenticated,
            ["processId"] = Process.GetCurrentProcess().Id,
            ["displayName"] = user.Length > 0 ? user : Environment.UserName,
            ["licenseType"] = "StandAlone"
        };
    }

    static JObject Answer(JObject request)
    {
        var reply = new JObject { ["action"] = request["action"], ["messageId"] = request["messageId"] };
        string text = (string)request["data"]?["text"] ?? string.Empty;
        string[] words = text.Split(new[] { ' ', '\t', '\n' }, StringSplitOptions.RemoveEmptyEntries);
        switch ((string)request["action"])
        {
            case "Authenticate":
                if (request["data"]?["username"] != null)
                {
                    user = (string)request["data"]["username"];
                    password = (string)request["data"]["password"] ?? string.Empty;
                }
                reply["data"] = AuthData();
                break;
            case "GetDefinition":
                reply["data"] = new JObject { ["text"] = text, ["definition"] = string.Format("\"{0}\": {1} letters", text, text.Count(char.IsLetter)) };
                break;
            case "GetSpeech":
                reply["data"] = new JObject { ["text"] = text, ["spokenWords"] = words.Length, ["speechDone"] = true };
                break;
            default:
                reply["error"] = new JObject { ["code"] = 1, ["message"] = "The simulator does not handle " + request["action"] };
                break;
        }
        return reply;
    }

    static string Receive(Stream stream)
    {
        var text = new StringBuilder();
        var buffer = new byte[4096];
        int read;
        while (!text.ToString().Contains(Eof) && (read = stream.Read(buffer, 0, buffer.Length)) > 0)
            text.Append(Encoding.UTF8.GetString(buffer, 0, read));
        string message = text.ToString();
        int end = message.IndexOf(Eof, StringComparison.Ordinal);
        return end >= 0 ? message.Substring(0, end) : message;
    }

    static void Send(JObject message)
    {
        try
        {
            using (var client = new TcpClient("localhost", hostPort))
            {
                byte[] bytes = Encoding.UTF8.GetBytes(message.ToString(Newtonsoft.Json.Formatting.None) + Eof);
                NetworkStream stream = client.GetStream();
                stream.Write(bytes, 0, bytes.Length);
                Receive(stream);
            }
        }
        catch (SocketException e)
        {
            Debug.WriteLine("No Read The Web host on port " + hostPort + ": " + e.Message);
        }
    }
}
