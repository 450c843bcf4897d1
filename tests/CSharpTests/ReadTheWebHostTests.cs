using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using K3LocalReadTheWebHost;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CSharpTests
{
    public class ReadTheWebHostTests
    {
        static readonly string HostFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReadTheWebHost");

        static Process StartHost(string folder, string arguments = "")
        {
            // The host's own folder, with its app.config and the main app's stand-in.
            return Process.Start(new ProcessStartInfo("mono", "K3LocalReadTheWebHost.exe " + arguments)
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            });
        }

        static JObject Exchange(Process host, string request)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(request);
            Stream input = host.StandardInput.BaseStream;
            input.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
            input.Write(bytes, 0, bytes.Length);
            input.Flush();
            Stream output = host.StandardOutput.BaseStream;
            byte[] reply = Read(output, BitConverter.ToInt32(Read(output, 4), 0));
            return JObject.Parse(Encoding.UTF8.GetString(reply));
        }

        static byte[] Read(Stream stream, int count)
        {
            var bytes = new byte[count];
            for (int read = 0, n; read < count; read += n)
                Assert.True((n = stream.Read(bytes, read, count - read)) > 0, "the host closed its output");
            return bytes;
        }

        [Fact]
        public void AnswersTheExtensionAndTalksToTheMainApp()
        {
            using (var installed = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\DALNELIO\Welnemex 3000\Installed"))
                if (string.IsNullOrEmpty(installed.GetValue("ProgramPath") as string))
                    installed.SetValue("ProgramPath", HostFolder);
            using (Process host = StartHost(HostFolder))
            {
                try
                {
                    Assert.Equal(2, (int)Exchange(host, "{\"action\":\"GetApiInfo\",\"messageId\":\"1\"}")["data"]["RtwApiVersion"]);
                    Assert.Equal("NONE", (string)Exchange(host, "{\"action\":\"GetAuthenticationMethod\",\"messageId\":\"2\"}")["data"]["authenticationMethod"]);
                    JObject login = Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"3\",\"data\":{\"username\":\"ann\",\"password\":\"pw\"}}");
                    Assert.Equal("ann", (string)login["data"]["displayName"]);
                    Assert.Null(login["data"]["password"]);
                    JObject definition = Exchange(host, "{\"action\":\"GetDefinition\",\"messageId\":\"4\",\"data\":{\"text\":\"cat\"}}");
                    Assert.Equal("4", (string)definition["messageId"]);
                    Assert.Contains("cat", (string)definition["data"]["definition"]);
                    Assert.Equal(2, (int)Exchange(host, "{\"action\":\"GetSpeech\",\"messageId\":\"5\",\"data\":{\"text\":\"two words\"}}")["data"]["spokenWords"]);
                    Assert.True((bool)Exchange(host, "{\"action\":\"Cancel\",\"messageId\":\"6\"}")["data"]["wasCanceled"]);
                    Assert.Equal((int)RtwErrorCode.INVALID_MESSAGE, (int)Exchange(host, "{\"action\":\"GetApiInfo\"}")["error"]["code"]);
                }
                finally
                {
                    host.StandardInput.Close();
                    Assert.True(host.WaitForExit(20000));
                }
            }
            Assert.Contains("Starting K3000 from K3000SimulatorForRtw.exe", File.ReadAllText(LogWriterFile()));
        }

        static string LogWriterFile() => Path.Combine(Path.GetTempPath(), "K3LocalReadTheWebHost.log");

        [Fact]
        public void SetAndRemoveRegistryPointTheBrowsersAtTheManifests()
        {
            using (var folder = new TestFolder())
            {
                foreach (string file in Directory.GetFiles(HostFolder))
                    File.Copy(file, Path.Combine(folder.Path, Path.GetFileName(file)));
                // Mono caches a key this process has opened, so each key is opened once, after the
                // host has changed it.
                const string chromeKey = @"SOFTWARE\Google\Chrome\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb";
                const string firefoxKey = @"SOFTWARE\Mozilla\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb";
                using (Process host = StartHost(folder.Path, "-setRegistry \"" + folder.Path + "\""))
                    Assert.True(host.WaitForExit(20000));
                string manifest = Path.Combine(folder.Path, "com.welnemexedu.k3000.readtheweb.chrome.json");
                Assert.Equal(Path.Combine(folder.Path, "com.welnemexedu.k3000.readtheweb.firefox.json"), Registry.LocalMachine.OpenSubKey(firefoxKey)?.GetValue(""));
                Assert.Equal(folder.Path + "\\K3LocalReadTheWebHost.exe", (string)JObject.Parse(File.ReadAllText(manifest))["path"]);
                using (Process host = StartHost(folder.Path, "-removeRegistry"))
                    Assert.True(host.WaitForExit(20000));
                Assert.Null(Registry.LocalMachine.OpenSubKey(chromeKey));
            }
        }

        [Theory]
        [InlineData("{\"action\":\"GetSpeech\",\"messageId\":\"1\"}", true)]
        [InlineData("{\"eventId\":\"AuthChanged\"}", true)]
        [InlineData("{\"action\":\"GetSpeech\"}", false)]
        [InlineData("{\"action\":\"Jump\",\"messageId\":\"1\"}", false)]
        [InlineData("{\"eventId\":\"Jumped\"}", false)]
        [InlineData("not json", false)]
        public void ValidationNeedsAKnownActionWithAnIdOrAKnownEvent(string text, bool valid)
        {
            var msg = new ReadTheWebMessage(text);
            Assert.Equal(valid, msg.ValidateMessage());
            Assert.Equal(!valid, msg.HasError);
            Assert.Equal(valid ? (int)RtwErrorCode.NO_ERROR : (int)RtwErrorCode.INVALID_MESSAGE, msg.ErrorCode);
        }

        [Fact]
        public void ErrorsDataAndCredentialsFollowTheMessage()
        {
            var msg = new ReadTheWebMessage("{\"action\":\"Authenticate\",\"messageId\":\"9\",\"data\":{\"username\":\"ann\",\"password\":\"pw\"}}\0\0");
            Assert.Equal(MessageAction.Authenticate, msg.messageAction);
            Assert.Equal("ann", msg.GetRequestDataField("username").ToString());
            Assert.Null(msg.GetRequestDataField("missing"));
            Assert.DoesNotContain("pw", msg.ToLogString());
            msg.SetError((int)RtwErrorCode.NO_K3_AVAILABLE, "none");
            Assert.Equal("none", msg.ErrorMessage);
            msg.SetError((int)RtwErrorCode.NO_ERROR, string.Empty);
            Assert.False(msg.HasError);
            msg.CleanMessageForWebExtensionResponse();
            Assert.Null(msg.GetRequestDataField("password"));
            msg.SetData(new { wasCanceled = true });
            Assert.Equal("{\"action\":\"Authenticate\",\"messageId\":\"9\",\"data\":{\"wasCanceled\":true}}", msg.ToString());
        }

        [Fact]
        public void LongRepliesAreChunkedWithinTheLimit()
        {
            var msg = new ReadTheWebMessage("{\"action\":\"GetDefinition\",\"messageId\":\"3\"}");
            Assert.Single(msg.GeneratedChunkedResponse(1000));
            msg.SetData(new { text = string.Concat(Enumerable.Repeat("\"é😀 quoted\" ", 40)) });
            var chunks = msg.GeneratedChunkedResponse(100);
            Assert.True(chunks.Count > 5);
            foreach (JObject chunk in chunks)
            {
                Assert.True(Encoding.UTF8.GetByteCount(JsonString((string)chunk["chunkData"])) <= 100);
                Assert.Equal(chunks.Count, (int)chunk["chunkCount"]);
                Assert.Equal("3", (string)chunk["messageId"]);
            }
            Assert.Equal(msg.ToString(), string.Concat(chunks.OrderBy(c => (int)c["chunkIndex"]).Select(c => (string)c["chunkData"])));
        }

        static string JsonString(string s) => Newtonsoft.Json.JsonConvert.ToString(s).Trim('"');
    }
}
