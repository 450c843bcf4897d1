/*
 * Tests a native-messaging host executable and its message class. The host runs under Mono with
 * redirected standard input and output, and each request and reply is a 4-byte length followed by
 * that many bytes of UTF-8 JSON. RunHost points an install registry value at a folder (or removes
 * it), runs a conversation, closes the host's input, waits for it to exit, and puts the previous
 * value back. The host's log in the temp folder is read from the length it had before the test, so
 * only this run's lines are checked. The last tests use ReadTheWebMessage directly for validation,
 * errors, credentials and chunking.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using K3LocalReadTheWebHost;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CSharpTests
{
    public class ReadTheWebHostTests
    {
        static readonly string HostFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReadTheWebHost");

        /// <summary>
        /// UseShellExecute must be false for the redirects. The working directory is the host's
        /// folder, where it reads its config.
        /// </summary>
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

        static void Send(Process host, string request)
        {
            // The prefix is the byte count, not the character count, in the machine's byte order
            // as BitConverter gives it.
            byte[] bytes = Encoding.UTF8.GetBytes(request);
            Stream input = host.StandardInput.BaseStream;
            input.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
            input.Write(bytes, 0, bytes.Length);
            input.Flush();
        }

        static JObject Exchange(Process host, string request)
        {
            Send(host, request);
            return Reply(host);
        }

        static JObject Reply(Process host) => JObject.Parse(Encoding.UTF8.GetString(Frame(host)));

        /// <summary>
        /// Reads the 4-byte length, then exactly that many bytes.
        /// </summary>
        static byte[] Frame(Process host)
        {
            Stream output = host.StandardOutput.BaseStream;
            return Read(output, BitConverter.ToInt32(Read(output, 4), 0));
        }

        static byte[] Read(Stream stream, int count)
        {
            var bytes = new byte[count];
            // A stream read can return fewer bytes than asked for, so the loop repeats until count
            // is reached. Each read may wait 30 s, and a read of 0 bytes means the host closed its
            // output.
            for (int read = 0, n; read < count; read += n)
            {
                var reading = stream.ReadAsync(bytes, read, count - read);
                Assert.True(reading.Wait(30000), "no reply from the host");
                Assert.True((n = reading.Result) > 0, "the host closed its output");
            }
            return bytes;
        }

        /// <summary>
        /// Runs the host from its folder as the browser starts it, with an install registered there
        /// (the host looks it up before it starts the main app's stand-in) or none; the path found
        /// before is put back.
        /// </summary>
        static void RunHost(Action<Process> talk, string folder = null, bool installed = true)
        {
            folder = folder ?? HostFolder;
            // The previous value is kept so the finally block restores it even when the
            // conversation throws.
            object programPath = SetProgramPath(installed ? folder : null);
            try
            {
                using (Process host = StartHost(folder))
                {
                    try { talk(host); }
                    finally
                    {
                        // Closing the host's input ends its loop; it must then exit within 20 s.
                        host.StandardInput.Close();
                        Assert.True(host.WaitForExit(20000));
                    }
                }
            }
            finally
            {
                SetProgramPath(programPath);
            }
        }

        /// <summary>
        /// CreateSubKey opens the key or creates it. A null value deletes ProgramPath (no error if
        /// absent), and the previous value comes back, null when there was none, so restoring null
        /// deletes it again.
        /// </summary>
        static object SetProgramPath(object value)
        {
            using (var installed = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\DALNELIO\Welnemex 3000\Installed"))
            {
                object previous = installed.GetValue("ProgramPath");
                if (value == null)
                    installed.DeleteValue("ProgramPath", false);
                else
                    installed.SetValue("ProgramPath", value);
                return previous;
            }
        }

        static void CopyHost(string folder)
        {
            // Copies only the top-level files; File.Copy throws if a file already exists, so the
            // folder is expected to be fresh.
            foreach (string file in Directory.GetFiles(HostFolder))
                File.Copy(file, Path.Combine(folder, Path.GetFileName(file)));
        }

        /// <summary>
        /// Gives 0 when there is no log yet, so LogSince then reads the whole file.
        /// </summary>
        static long LogLength() => File.Exists(Log) ? new FileInfo(Log).Length : 0;

        static string LogSince(long start)
        {
            // FileShare.ReadWrite lets the log be read while another process may still hold it
            // open for writing.
            using (var reader = new StreamReader(new FileStream(Log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                reader.BaseStream.Seek(start, SeekOrigin.Begin);
                return reader.ReadToEnd();
            }
        }

        static readonly string Log = Path.Combine(Path.GetTempPath(), "K3LocalReadTheWebHost.log");

        [Fact]
        public void AnswersTheExtensionAndTalksToTheMainApp()
        {
            long logStart = LogLength();
            RunHost(host =>
            {
                // A good login returns a display name, and the password is not echoed back in the
                // reply.
                Assert.Equal(2, (int)Exchange(host, "{\"action\":\"GetApiInfo\",\"messageId\":\"1\"}")["data"]["RtwApiVersion"]);
                Assert.Equal("NONE", (string)Exchange(host, "{\"action\":\"GetAuthenticationMethod\",\"messageId\":\"2\"}")["data"]["authenticationMethod"]);
                JObject login = Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"3\",\"data\":{\"username\":\"ann\",\"password\":\"pw\"}}");
                Assert.Equal("ann", (string)login["data"]["displayName"]);
                Assert.Null(login["data"]["password"]);

                // A request over 1 MB; its reply comes in chunks of at most 1 MB each, wrapper included.
                // A reply the host makes while it writes them waits until they are written.
                string text = "cat " + new string('a', 1200 * 1000);
                Send(host, "{\"action\":\"GetDefinition\",\"messageId\":\"4\",\"data\":{\"text\":\"" + text + "\"}}");
                // Only the first frame's length is read, then request 5 is sent while the chunked
                // reply is still pending; the sleep gives the host time to take it.
                Stream output = host.StandardOutput.BaseStream;
                int length = BitConverter.ToInt32(Read(output, 4), 0);
                Send(host, "{\"action\":\"GetApiInfo\",\"messageId\":\"5\"}");
                Thread.Sleep(500);
                var joined = new StringBuilder();
                JObject chunk;
                do
                {
                    // The first frame uses the length already read; later frames are read whole.
                    // Each frame is at most 1 MB.
                    byte[] frame = length > 0 ? Read(output, length) : Frame(host);
                    length = 0;
                    Assert.True(frame.Length <= 1048576, frame.Length + " bytes in one frame");
                    chunk = JObject.Parse(Encoding.UTF8.GetString(frame));
                    joined.Append((string)chunk["chunkData"]);
                }
                while ((int)chunk["chunkIndex"] + 1 < (int)chunk["chunkCount"]);
                JObject definition = JObject.Parse(joined.ToString());
                Assert.Equal("4", (string)definition["messageId"]);
                Assert.Equal(text, (string)definition["data"]["text"]);
                Assert.Equal("5", (string)Reply(host)["messageId"]);
                // "two words" counts as 2 spoken words.
                Assert.Equal(2, (int)Exchange(host, "{\"action\":\"GetSpeech\",\"messageId\":\"5\",\"data\":{\"text\":\"two words\"}}")["data"]["spokenWords"]);
                Assert.True((bool)Exchange(host, "{\"action\":\"Cancel\",\"messageId\":\"6\"}")["data"]["wasCanceled"]);
                // A request without a messageId is answered with an INVALID_MESSAGE error.
                Assert.Equal((int)RtwErrorCode.INVALID_MESSAGE, (int)Exchange(host, "{\"action\":\"GetApiInfo\"}")["error"]["code"]);
            });
            // The log must show that the main app was started during this test's run.
            Assert.Contains("Starting K3000 from K3000SimulatorForRtw.exe", LogSince(logStart));
        }

        [Fact]
        public void WithoutAnInstallALoginIsRefusedAndItsPasswordIsNotLogged()
        {
            using (var folder = new TestFolder())
            {
                CopyHost(folder.Path);
                string config = Path.Combine(folder.Path, "K3LocalReadTheWebHost.exe.config");
                // Raising the copied host's log level from Info to Debug makes it log request
                // contents, which the assertions below rely on.
                File.WriteAllText(config, File.ReadAllText(config).Replace("<value>Info</value>", "<value>Debug</value>"));
                long logStart = LogLength();
                RunHost(host =>
                {
                    JObject login = Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"1\",\"data\":{\"username\":\"ann\",\"password\":\"secret-word\"}}");
                    // With no install registered, the login fails with NO_K3_AVAILABLE, yet the
                    // host keeps answering other requests.
                    Assert.Equal((int)RtwErrorCode.NO_K3_AVAILABLE, (int)login["error"]["code"]);
                    Assert.Equal(2, (int)Exchange(host, "{\"action\":\"GetApiInfo\",\"messageId\":\"2\"}")["data"]["RtwApiVersion"]);
                }, folder.Path, installed: false);
                string logged = LogSince(logStart);
                Assert.Contains("\"username\":\"ann\"", logged);
                // The username is logged but the password is not, even at Debug level.
                Assert.DoesNotContain("secret-word", logged);
            }
        }

        [Fact]
        public void RefusesRequestsWithoutALoginAndReportsBadLogins()
        {
            const string definition = "{\"action\":\"GetDefinition\",\"messageId\":\"1\",\"data\":{\"text\":\"cat\"}}";
            RunHost(host =>
            {
                // Refused before any login, with one reply.
                Assert.Equal((int)RtwErrorCode.NO_K3_RESPONSE, (int)Exchange(host, definition)["error"]["code"]);
                // An empty password gets an error reply, AUTHORIZATION_FAILED, rather than data.
                Assert.Equal((int)RtwErrorCode.AUTHORIZATION_FAILED, (int)Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"2\",\"data\":{\"username\":\"ann\",\"password\":\"\"}}")["error"]["code"]);
                JObject login = Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"3\",\"data\":{\"username\":\"ann\",\"password\":\"pw\"}}");
                Assert.True((bool)login["data"]["authenticated"]);
                Assert.Equal("cat", (string)Exchange(host, definition)["data"]["text"]);

                // A bad login after a good one ends the serving: once the host reads it, it closes the
                // main app and refuses requests.
                Assert.False((bool)Exchange(host, "{\"action\":\"Authenticate\",\"messageId\":\"4\",\"data\":{\"username\":\"ann\",\"password\":\"\"}}")["data"]["authenticated"]);
                // A good login reports the main app's process id; the test waits up to 5 s for
                // that process to exit after the bad login, then checks that requests are refused.
                int mainApp = (int)login["data"]["processId"];
                for (int i = 0; i < 50 && Process.GetProcesses().Any(p => p.Id == mainApp); i++)
                    Thread.Sleep(100);
                Assert.Equal((int)RtwErrorCode.NO_K3_RESPONSE, (int)Exchange(host, definition)["error"]["code"]);
            });
        }

        [Fact]
        public void SetAndRemoveRegistryPointTheBrowsersAtTheManifests()
        {
            using (var folder = new TestFolder())
            {
                CopyHost(folder.Path);
                // Mono caches a key this process has opened, so each key is opened once, after the
                // host has changed it.
                const string chromeKey = @"SOFTWARE\Google\Chrome\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb";
                // The host writes the keys and manifests in its folder and exits; the manifest's
                // path joins the folder and the executable name with a backslash.
                const string firefoxKey = @"SOFTWARE\Mozilla\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb";
                using (Process host = StartHost(folder.Path, "-setRegistry \"" + folder.Path + "\""))
                    Assert.True(host.WaitForExit(20000));
                string manifest = Path.Combine(folder.Path, "com.welnemexedu.k3000.readtheweb.chrome.json");
                Assert.Equal(Path.Combine(folder.Path, "com.welnemexedu.k3000.readtheweb.firefox.json"), Registry.LocalMachine.OpenSubKey(firefoxKey)?.GetValue(""));
                Assert.Equal(folder.Path + "\\K3LocalReadTheWebHost.exe", (string)JObject.Parse(File.ReadAllText(manifest))["path"]);
                // After removal the key is opened for the first time, so the cached-key issue
                // noted above does not arise.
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
            // Trailing NUL characters after the JSON still parse.
            var msg = new ReadTheWebMessage("{\"action\":\"Authenticate\",\"messageId\":\"9\",\"data\":{\"username\":\"ann\",\"password\":\"pw\"}}\0\0");
            Assert.Equal(MessageAction.Authenticate, msg.messageAction);
            Assert.Equal("ann", msg.GetRequestDataField("username").ToString());
            Assert.Null(msg.GetRequestDataField("missing"));
            // ToLogString leaves the password out, while the request data itself still holds it
            // until it is cleaned.
            Assert.DoesNotContain("pw", msg.ToLogString());
            msg.SetError((int)RtwErrorCode.NO_K3_AVAILABLE, "none");
            Assert.Equal("none", msg.ErrorMessage);
            // Setting NO_ERROR clears HasError.
            msg.SetError((int)RtwErrorCode.NO_ERROR, string.Empty);
            Assert.False(msg.HasError);
            msg.CleanMessageForWebExtensionResponse();
            Assert.Null(msg.GetRequestDataField("password"));
            msg.SetData(new { wasCanceled = true });
            // SetData replaces the whole data object, and ToString gives compact JSON.
            Assert.Equal("{\"action\":\"Authenticate\",\"messageId\":\"9\",\"data\":{\"wasCanceled\":true}}", msg.ToString());
        }

        [Fact]
        public void LongRepliesAreChunkedWithinTheLimit()
        {
            var msg = new ReadTheWebMessage("{\"action\":\"GetDefinition\",\"messageId\":\"3\"}");
            // A reply that fits within the limit comes back as a single chunk.
            Assert.Single(msg.GeneratedChunkedResponse(1000));
            // Quotes, an accented letter and an emoji make the escaped and UTF-8 byte sizes larger
            // than the character count; with a 200-byte limit this gives more than five chunks.
            msg.SetData(new { text = string.Concat(Enumerable.Repeat("\"é😀 quoted\" ", 40)) });
            var chunks = msg.GeneratedChunkedResponse(200);
            Assert.True(chunks.Count > 5);
            foreach (JObject chunk in chunks)
            {
                Assert.True(Encoding.UTF8.GetByteCount(chunk.ToString(Newtonsoft.Json.Formatting.None)) <= 200);
                Assert.Equal(chunks.Count, (int)chunk["chunkCount"]);
                Assert.Equal("3", (string)chunk["messageId"]);
            }
            // Joining chunkData in chunkIndex order rebuilds the exact serialized message.
            Assert.Equal(msg.ToString(), string.Concat(chunks.OrderBy(c => (int)c["chunkIndex"]).Select(c => (string)c["chunkData"])));
        }
    }
}
