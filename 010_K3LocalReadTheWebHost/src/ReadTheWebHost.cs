using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Diagnostics;
using Microsoft.Win32;
using System.Linq;
using System.Configuration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace K3LocalReadTheWebHost
{
    /// <summary>
    /// Native-messaging host between the reading-program extension and a locally running K3
    /// process. The browser talks to it over stdin and stdout with length-prefixed JSON. K3 talks
    /// to it over two localhost TCP ports. All state is static and shared between the main reader
    /// loop and the K3 listener thread.
    /// </summary>
    internal class ReadTheWebHost
    {
        internal const string CHROME_READ_THE_WEB_JSON_FILE = "com.welnemexedu.k3000.readtheweb.chrome.json";
        internal const string FIREFOX_READ_THE_WEB_JSON_FILE = "com.welnemexedu.k3000.readtheweb.firefox.json";
        internal const string EDGE_READ_THE_WEB_JSON_FILE = "com.welnemexedu.k3000.readtheweb.edge.json";
        /// <summary>
        /// Appended to every message sent to K3 and stripped from every message read from it. Both
        /// sides must use the same marker, or replies never terminate.
        /// </summary>
        private static string _eofTerminator = "<EOF>";
        /// <summary>
        /// Port K3 listens on for requests from this host. The K3ServicePort app setting overrides
        /// it when that setting is positive.
        /// </summary>
        private static int _k3AppServicePort = 11000;
        /// <summary>
        /// Port this host listens on for K3 replies and events. The K3RtwHostPort app setting
        /// overrides it when that setting is positive.
        /// </summary>
        private static int _k3RtwHostPort = 11100;
        private static string _hostName = "localhost";
        private static RtwAuthenticationMethod _authenticationMethod = RtwAuthenticationMethod.NONE;
        private static bool _k3IsWebLicenseEdition = false;
        private static TcpListener _tcpListener = null;
        /// <summary>
        /// Set by the listener thread when K3 reports a failed login, and polled by StartK3Process
        /// while it waits. There is no lock, so each thread may see the value late.
        /// </summary>
        private static bool _userAuthReceivedFalse = false;
        private static bool _isBrivodor = false;
        /// <summary>
        /// Non-null only once K3 has reported its process id. SendMessageToK3 refuses to send
        /// anything except authentication while this is null.
        /// </summary>
        private static Process _k3Process = null;

        private static AuthorizedEntity _authCredentials = null;
        /// <summary>
        /// 1048500 is 76 bytes below 1 MB (1048576). That leaves room for the chunk wrapper fields
        /// added by GeneratedChunkedResponse.
        /// </summary>
        private static int _maxMessageToWebAppMessageSize = 1048500; //Chrome message from web-extension must be 1 MB=1048576 or less so Max length = 1 MB - chunkMsgtotal.length - 1 MB includes some overhead extra
        /// <summary>
        /// Held while a message's frames are written, so the listener thread and the main thread
        /// never write to stdout at the same time.
        /// </summary>
        private static readonly object _webAppOutputLock = new object();
        private const int _apiVersion = 2; //This is the version of this RTW host NOT the K3000 version.
        /// <summary>
        /// Used as both the connection retry limit and the number of 2-second waits for K3 to
        /// start. With 20, the startup wait is about 40 seconds.
        /// </summary>
        private static int _maxFailedConnections = 20; //how many times may the RTW browser try to connect to K3 before we give up
        private static int _failedConnectionCount = 0; //How many times has this host tried to connect to K3 automatically - so we can limit the number of attempts.
        /// <summary>
        /// The cap is Int32.MaxValue - 1, so in practice it only rejects a length of
        /// Int32.MaxValue.
        /// </summary>
        private static int _maxIncomingWebAppMessageLength = Int32.MaxValue - 1;
        private static LogWriter.LogEventType _loggingLevel = LogWriter.LogEventType.OFF;
        /// <summary>
        /// Set when another host instance is running. In this mode every request except GetApiInfo
        /// is answered with an error, so the extension can still check the version and learn why
        /// nothing else works.
        /// </summary>
        private static bool _dieMode = false;
        private static LogWriter _logWriter = LogWriter.Instance;


        static bool _runFlag;
        /// <summary>
        /// The settings are read before anything is logged. The registry switches are handled
        /// before the single-instance check, so that installer runs can proceed while a
        /// browser-launched host is running.
        /// </summary>
        private static void Main(string[] args)
        {
            _runFlag = true; //By default, main loop runs

            #region read ini file settings

            // If the setting is not a valid level name, TryParse leaves the level at its default
            // value, not OFF.
            Enum.TryParse(K3LocalReadTheWebHost.Properties.Settings.Default.LoggingLevel.ToUpper(), out _loggingLevel);
            _maxFailedConnections = K3LocalReadTheWebHost.Properties.Settings.Default.MaximumFailedConnections;

            //Debug settings from app.config
            int port = ApplicationSettingsHelper.K3ServicePort;
            if (port > 0)
                _k3AppServicePort = port;

            port = ApplicationSettingsHelper.K3RtwHostPort;
            if (port > 0)
                _k3RtwHostPort = port;


            #endregion

            Log(LogWriter.LogEventType.INFO, "Starting");

            Log(LogWriter.LogEventType.DEBUG, string.Format("K3AppServicePort = {0}, K3RtwHostPort = {1}", _k3AppServicePort, _k3RtwHostPort));

            bool killHost = ProcessArguments(args);
            if (killHost)
                return;

            // When running with the registry switches, the process exits before this check and
            // never sees another instance.
            if (CheckForAdditionalRunningInstance())
            {
                Log(LogWriter.LogEventType.ERROR, "There is at least one additional local RTW host running - sending a error message to RTWx and exiting.");
                _dieMode = true;
            }

            #region Setup comm with K3
            ConnectData connectData = new ConnectData()
            {
                HostName = _hostName,
                Port = _k3RtwHostPort
            };

            // A background thread, so the process can exit when the stdin loop ends even while
            // AcceptTcpClient is blocking.
            Thread k3CommThread = new Thread(IncomingK3MessageHandler)
            {
                IsBackground = true
            };

            k3CommThread.Start(connectData);

            #endregion

            //Check user auth information to determine proper authentication method.
            InitializeAuthenticationMethodAndK3Edition();

            ReadTheWebMessage msg;
            // The loop ends when stdin yields no action, usually because the browser closed the
            // pipe. The host exits then.
            while ((msg = ReadMessageFromWebApp()) != null)
            {
                ProcessMessage(msg);
                // _failedConnectionCount resets to 0 on every successful send. Only consecutive
                // failures stop the host.
                if (_failedConnectionCount > _maxFailedConnections)
                {
                    Log(LogWriter.LogEventType.ERROR, "The number of failed connections have exceeded the maximum allowed - terminating.");
                    break;
                }
            }

            // This stops the listener loop. _tcpListener.Stop also unblocks any pending
            // AcceptTcpClient.
            _runFlag = false;

            if (_tcpListener != null)
                _tcpListener.Stop();

            // K3 is killed only when this host paired with it or started it, because _k3Process is
            // only set in that case.
            if (_k3Process != null && !_k3Process.HasExited)
                _k3Process.Kill();

            Log(LogWriter.LogEventType.INFO, "Terminating");
        }

        /**
        * Process the incoming message from RTW extension.
        * @function processMessage
        * @parameter msg - A ReadTheWebMessage object holding the data..
        */
        private static void ProcessMessage(ReadTheWebMessage msg)
        {
            // Invalid messages skip dispatch. ValidateMessage is expected to set an error on them,
            // which the HasError check at the end reports.
            bool success = msg.ValidateMessage();

            if (success)
            {
                Log(LogWriter.LogEventType.VERBOSE, "Request From RTW Extension Received : {0}", GetMessageActionAndId(msg));
                Log(LogWriter.LogEventType.DEBUG, "Message : {0}", msg.ToLogString());

                if (_dieMode && msg.messageAction != MessageAction.GetApiInfo)
                {
                    //For client version check, let it come through.  Any other request will result in an immediate death.
                    msg.SetError((int)RtwErrorCode.ONLY_ONE_RUNNING_ERROR_MESSAGE,
                        "A copy of RTWh was found running during start up - only one RTW browser at a time is allowed.");
                }
                else
                {
                    switch (msg.messageAction)
                    {
                        case MessageAction.Authenticate:
                            RequestAuthentification(msg);
                            break;
                        case MessageAction.GetAuthenticationMethod:
                            GetAuthenticationMethod(msg);
                            break;
                        case MessageAction.GetApiInfo:
                            GetApiInfo(msg);
                            break;
                        case MessageAction.Cancel:
                            DoCancelRequest(msg);
                            break;
                        case MessageAction.GetDefinition:
                            RequestDefinition(msg);
                            break;
                        case MessageAction.GetSpeech:
                            RequestSpeech(msg);
                            break;
                        default:
                            break;
                    }
                }
            }


            // Handlers that already replied successfully leave HasError false, so only error
            // replies are sent from here.
            if (msg.HasError)
                SendMessageToWebApp(msg);
        }

        /**
         * Return local host class API version and k3 license web version.  No messaging to K3 is needed for this.
         * @function GetApiInfo
         * @parameter {ReadTheWebMessage} - msg - must be non null
         */
        private static void GetApiInfo(ReadTheWebMessage msg)
        {
            //This RTW host can only work with a web license if this instance of the extension is not running on Brivodor K3000.

            bool isWebLicenseHost = (_k3IsWebLicenseEdition && !_isBrivodor);
            // A web license is reported only when the installation is not Brivodor.
            msg.SetData(new { RtwApiVersion = _apiVersion, IsWebLicenseHost = isWebLicenseHost });
            SendMessageToWebApp(msg);
        }

        /**
         * Return the proper K3 RTW authentication method to use with the host to RTWx .  No messaging to K3 is needed for this.
         * @function GetAuthenticationMethod
         * @parameter {ReadTheWebMessage} - msg - must be non null
         */
        private static void GetAuthenticationMethod(ReadTheWebMessage msg)
        {
            msg.SetData(new { authenticationMethod = _authenticationMethod.ToString() });
            SendMessageToWebApp(msg);
        }

        /**
        * Request that the current K3 operation is stopped.
        * This essentially cancels the request on the RTW host system.
        * Success for this function means we get a response back from the K3 running on this computer.
        * If there is no persistent RTW host running then there is no K3 and any outstanding request has been canceled.
        * Sending CANCEL for multiple requests may produce weird results sind only the last CANCEL message will generate a reply.
        * RTWx retains a list of outstanding requests.
        * @function doCancelRequest
        * @parameter msg - A ReadTheWebMessage object holding the data..
        */
        private static void DoCancelRequest(ReadTheWebMessage msg)
        {
            // Answered locally without contacting K3, and it always reports success.
            msg.SetData(new { wasCanceled = true });
            SendMessageToWebApp(msg);
        }

        /**
         * Request that an authentication event is sent to the K3 simulator.
         * @function requestAuthentification
         * @parameter msg - A ReadTheWebMessage object holding the data.
         */
        private static void RequestAuthentification(ReadTheWebMessage msg)
        {
            // Before K3 is known, the existing-K3 check is skipped. This lets a login reach an
            // already running K3 that has not yet reported its process id.
            SendMessageToK3(msg, _hostName, _k3AppServicePort, _k3Process == null);
            if (msg.HasError)
            {
                // Only "no K3 listening" triggers a launch. Other errors are left on the message
                // for ProcessMessage to report.
                if (msg.ErrorCode == (int)RtwErrorCode.NO_K3_AVAILABLE)
                {
                    #region launch K3 with user credentials in cmdline
                    //Start K3Local
                    try
                    {
                        StartK3Process(msg);
                    }
                    catch (InvalidOperationException e)
                    {
                        msg.SetError((int)RtwErrorCode.NO_K3_AVAILABLE, e.Message);
                        return;
                    }

                    if (_userAuthReceivedFalse)
                    {
                        msg.SetError((int)RtwErrorCode.AUTHORIZATION_FAILED, "Username or password incorrect");
                        // This returns before the method method is reset to NONE, so the extension
                        // is still asked for credentials.
                        return; //This is a special case where we return with an error ( SetError only occurs above ) - due to an incorrect username or password provided to the host and passed to K3.
                    }
                    else
                        msg.SetError((int)RtwErrorCode.NO_ERROR, string.Empty);
                    #endregion
                    //Resend the request to K3
                    SendMessageToK3(msg, _hostName, _k3AppServicePort, false);
                }
            }
            // After any attempt, the method is reset to NONE. UpdateAuthorizationCredentials or
            // InitializeAuthenticationMethodAndK3Edition sets it again from K3's auth reply.
            _authenticationMethod = RtwAuthenticationMethod.NONE;
        }

        /**
         * Request that a speech event is sent to the K3 simulator.
         * @function RequestSpeech
         * @parameter msg - A ReadTheWebMessage object holding the data.
         */
        private static void RequestSpeech(ReadTheWebMessage msg)
        {
            #region debug stuff
            // The text is read only for logging. This throws if the request has no "text" field.
            string requestText = msg.GetRequestDataField("text").ToString();
            Log(LogWriter.LogEventType.DEBUG, "Request Speech : {0}", requestText);
            #endregion
            SendMessageToK3(msg, _hostName, _k3AppServicePort, false);
        }

        /// <summary>
        /// Forwards a definition request to K3. The reply comes back on the listener thread. Only
        /// errors are returned on this path.
        /// </summary>
        private static void RequestDefinition(ReadTheWebMessage msg)
        {
            SendMessageToK3(msg, _hostName, _k3AppServicePort, false);
        }

        /**
        * This function is used to start a listener that basically allows the RTW browser to communicate with the
        * RTW host and - through it - K3.
        * @function ReadTheWebMessage.readMessage
        * @return {ReadTheWebMessage} - A ReadTheWebMessage object holding the event data from the chrome web extension.
        */
        private static ReadTheWebMessage ReadMessageFromWebApp()
        {
            Stream inStream = Console.OpenStandardInput();
            int length = 0;
            byte[] bytes = new byte[4];

            // The byte count read is not checked. On a closed pipe the buffer stays zero, so the
            // length is 0 and the message below has no action, which ends the loop.
            inStream.Read(bytes, 0, 4);
            length = BitConverter.ToInt32(bytes, 0);

            //Be sure incoming message length is valid - really huge messages are bad and can crush RTWh.
            if (length > _maxIncomingWebAppMessageLength)
            {
                Log(LogWriter.LogEventType.ERROR, "Invalid message received from web app - message length preable is either less than one or greater than {0} - terminating host.", _maxIncomingWebAppMessageLength);
                return null;
            }

            // The length prefix counts bytes: exactly that many are read, however they arrive, and
            // decoded as UTF-8.
            byte[] body = new byte[length];
            int read = 0, count;
            while (read < length && (count = inStream.Read(body, read, length - read)) > 0)
                read += count;

            string result = Encoding.UTF8.GetString(body, 0, read);
            ReadTheWebMessage msg = new ReadTheWebMessage(result);

            // A message with no action counts as end of input, which stops the host.
            return string.IsNullOrEmpty(msg.action) == false ? msg : null;
        }

        /**
         * Send a message to the WBE browser holding data returned from either K3 or a local error.
         * @function sendMessageToWebApp
         * @param {string} message - Message to send as a string.
         */
        private static void SendMessageToWebApp(ReadTheWebMessage msg)
        {
            // AuthChanged events are only used internally to pair with K3 and update credentials.
            // They are never forwarded to the extension.
            if (msg.messageEvent == MessageEvent.AuthChanged)
                return;

            Log(LogWriter.LogEventType.VERBOSE, "Sending Message To RTW Extension : {0}", GetMessageActionAndId(msg));
            msg.CleanMessageForWebExtensionResponse();

            #region debug stuff
            Log(LogWriter.LogEventType.DEBUG, "Message : {0}", msg.ToLogString());
            #endregion

            // Large payloads are split so that no single frame exceeds the browser's 1 MB limit
            // for messages from a host.
            var chunkMessages = msg.GeneratedChunkedResponse(_maxMessageToWebAppMessageSize);


            Log(LogWriter.LogEventType.DEBUG, "There were {0} Chunked Responses Generated.", chunkMessages.Count);

            lock (_webAppOutputLock)
            foreach (JObject chunk in chunkMessages)
            {
                //Extension is expecting a Stream of UTF8 encoding.
                var bytes = Encoding.UTF8.GetBytes(chunk.ToString(Newtonsoft.Json.Formatting.None));


                var stdout = Console.OpenStandardOutput();
                // Writes the 4-byte little-endian length prefix that native messaging requires.
                // For example, 300 bytes is written as 2C 01 00 00.
                stdout.WriteByte((byte)(bytes.Length & 0xff));
                stdout.WriteByte((byte)(bytes.Length >> 8 & 0xff));
                stdout.WriteByte((byte)(bytes.Length >> 16 & 0xff));
                stdout.WriteByte((byte)(bytes.Length >> 24 & 0xff));
                stdout.Write(bytes, 0, bytes.Length);
                // Flushed after every chunk so the browser receives each frame immediately.
                stdout.Flush();
            }
        }

        /**
         * Returns the current collective message action scope an id for logging.
         * and is used perform logic for and RTW host use.
         * @function getMessageActionAndId
         * @param msg
         * @return
         */
        private static string GetMessageActionAndId(ReadTheWebMessage msg)
        {
            if (msg == null)
                return "Supplied Message Is Null";

            // Replies and requests carry action and messageId. Events carry only eventId, which is
            // used for both halves.
            return string.Format("{0} - {1}", (msg.messageAction != MessageAction.Unknown ? msg.action : msg.eventId),
                (msg.messageAction != MessageAction.Unknown ? msg.messageId : msg.eventId));
        }

        /**
		 * Set the authentication method appropriate for this host and the K3 version installed.
		 * @function InitializeAuthenticationMethodAndK3Edition
		 */
        private static void InitializeAuthenticationMethodAndK3Edition()
        {
            // This runs again each time K3 reports a logout, so every field is recomputed from
            // scratch.
            _authenticationMethod = RtwAuthenticationMethod.NONE; //Initial value

            //For Debug Testing
            string authMethod = ApplicationSettingsHelper.DebugAuthenticationMethod;
            if (!string.IsNullOrEmpty(authMethod))
            {
                // A valid debug override replaces product detection. Then _k3IsWebLicenseEdition
                // and _isBrivodor keep their previous values.
                if (Enum.TryParse(authMethod, true, out RtwAuthenticationMethod am))
                {
                    _authenticationMethod = am;
                    return;
                }
            }
            else
            {
                var productId = new ProductIdentifier();
                //Web licenses must use dynamic authentication...
                _k3IsWebLicenseEdition = productId.TestForWebLicenseProduct();
                _isBrivodor = productId.TestForBrivodorInstallation();
                if (_isBrivodor)
                {
                    Log(LogWriter.LogEventType.VERBOSE, "Brivodor installation detected.");
                }

                // The web license check takes priority. NET and multi-user standalone installs
                // need only a username. Everything else stays NONE.
                if (_k3IsWebLicenseEdition)
                    _authenticationMethod = RtwAuthenticationMethod.USERNAME_AND_PASSWORD;
                //...but NET and Stand Alone with multiple users must provide username for license check.
                else if (productId.TestForStandAloneProductWithMultipleUsers() || productId.TestForNetLicenseProduct())
                    _authenticationMethod = RtwAuthenticationMethod.USERNAME;
            }
        }

        #region Arg processing and registry settings

        /**
        * Process any args passed to the RTW host.
        * @function processArguments
        * @param {[]} String[] args - passed in on start.
        */
        private static bool ProcessArguments(string[] args)
        {
            if (args.Contains("-setRegistry"))
            {
                Log(LogWriter.LogEventType.INFO, "Setting registry values for local Read The Web.");

                string path = string.Empty;

                // Any argument count other than 2 falls back to the installed "ReadTheWeb" folder,
                // where the patcher puts the host. That folder is only a relative name if the
                // install path is missing.
                if (args.Length != 2)
                {
                    path = Path.Combine(GetK3InstalledLocation(), "ReadTheWeb");
                }
                else
                    path = args[1];

                bool errorEncountered = false;
                string result = RegistrySettingsHelper.AddReadTheWebRegistryKeys(path, null);

                if (!string.IsNullOrEmpty(result))
                {
                    Log(LogWriter.LogEventType.ERROR, result);
                    errorEncountered = true;
                }

                // Each manifest is updated only if the previous step succeeded. True means failure
                // here.
                if (!errorEncountered)
                    errorEncountered = UpdatePathInLocalReadTheWebJsonFile(path,
                        Path.Combine(path, CHROME_READ_THE_WEB_JSON_FILE));
                if (!errorEncountered)
                    errorEncountered = UpdatePathInLocalReadTheWebJsonFile(path,
                        Path.Combine(path, FIREFOX_READ_THE_WEB_JSON_FILE));
                if (!errorEncountered)
                    UpdatePathInLocalReadTheWebJsonFile(path, Path.Combine(path, EDGE_READ_THE_WEB_JSON_FILE));

                return true;
            }
            if (args.Contains("-removeRegistry"))
            {
                Log(LogWriter.LogEventType.INFO, "Removing registry values for local Read The Web");

                string result = RegistrySettingsHelper.RemoveReadTheWebRegistryKeys(null);

                if (!string.IsNullOrEmpty(result))
                    Log(LogWriter.LogEventType.ERROR, result);

                return true;
            }

            //If the arguments length is not equal to 0, then we have some sort of unknown message.
            if (args.Length != 0)
            {
                if (args.Length == 2 && args[0].StartsWith("chrome-extension:"))
                {
                    Log(LogWriter.LogEventType.INFO, "Invoked by {0}", args[0]);
                }
                else if (args[0].Contains(FIREFOX_READ_THE_WEB_JSON_FILE))
                {
                    Log(LogWriter.LogEventType.INFO, "Invoked by Firefox: arg0 {0}", args[0]);
                }
                else
                {
                    Log(LogWriter.LogEventType.ERROR, "Unknown argument supplied : {0}", args[0]);
                }
            }
            return false;
        }
        #endregion

        #region K3 Communication stuff

        /**
         * Look up the K3000 installation folder in the 32 and 64 bit registry views.
         * @function GetK3InstalledLocation
         * @return {string} - the installation folder or an empty string if it can not be found.
         */
        private static string GetK3InstalledLocation()
        {
            string installedPath = string.Empty;
            var baseKeys = new List<RegistryKey>(2);

            RegistryKey key32 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32);
            if (key32 != null)
                baseKeys.Add(key32);

            RegistryKey key64 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
            if (key64 != null)
                baseKeys.Add(key64);

            RegistryKey subKey = null;
            foreach (RegistryKey baseKey in baseKeys)
            {
                subKey = baseKey.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Welnemex 3000.exe");
                if (subKey != null)
                {
                    installedPath = subKey.GetValue("", string.Empty).ToString();
                    subKey.Close();
                    if (!string.IsNullOrEmpty(installedPath))
                    {
                        // The App Paths default value is the full exe path, so only its folder is
                        // kept.
                        installedPath = Path.GetDirectoryName(installedPath);
                        break;
                    }
                }
            }

            if (string.IsNullOrEmpty(installedPath))
            {
                foreach (RegistryKey baseKey in baseKeys)
                {
                    subKey = baseKey.OpenSubKey(@"Software\DALNELIO\Welnemex 3000\Installed");
                    if (subKey != null)
                    {
                        installedPath = subKey.GetValue("ProgramPath", string.Empty).ToString();
                        subKey.Close();
                    }

                    if (!string.IsNullOrEmpty(installedPath))
                        break;
                }
            }

            if (string.IsNullOrEmpty(installedPath))
                Log(LogWriter.LogEventType.ERROR, "The K3000 installed path can not be found in the registry!");

            //For Debug Testing
            if (!string.IsNullOrEmpty(ApplicationSettingsHelper.DebugK3Location))
                installedPath = ApplicationSettingsHelper.DebugK3Location;

            foreach (RegistryKey baseKey in baseKeys)
                baseKey.Close();

            return installedPath;
        }

        /**
         * Attempt to connect to K3 if not already running.
         * @function StartK3Process.
		 * @param {ReadTheWebMessage} msg - the incoming message request that required a K3 connection.
         */
        private static void StartK3Process(ReadTheWebMessage msg)
        {
            if (msg == null)
                throw new ArgumentException("StartK3Process called with a null message.");

            if (_k3Process == null || _k3Process.HasExited)
            {
                //We won't start K3 unless the action is Authenticate - since we only return a username and password to the host to start K3.
                if (msg.messageAction != MessageAction.Authenticate)
                {
                    Log(LogWriter.LogEventType.ERROR, "StartK3Process called with an invalid message action {0}", GetMessageActionAndId(msg));
                    return;
                }

                // Cleared before launch so a stale failure from an earlier attempt does not end
                // the wait immediately.
                _userAuthReceivedFalse = false;
                string username = string.Empty;
                string password = string.Empty;
                if (msg.GetRequestDataField("username") != null)
                {
                    username = msg.GetRequestDataField("username").ToString();
                    // This assumes "password" is present whenever "username" is. If it is missing,
                    // this throws.
                    password = msg.GetRequestDataField("password").ToString();
                }

                int maxWaitIntervals = _maxFailedConnections;

                Process proc = new Process();
                string fullPath = GetK3InstalledLocation();
                if (string.IsNullOrEmpty(fullPath))
                {
                    throw new InvalidOperationException("A local installation of Welnemex 3000 can not be found.");
                }

                fullPath = Path.Combine(fullPath, "welnemex 3000.exe");

                // With the simulator setting, the registry path lookup above still has to succeed.
                if (ApplicationSettingsHelper.UseK3Simulator)
                    fullPath = "K3000SimulatorForRtw.exe";

                Log(LogWriter.LogEventType.INFO, "Starting K3000 from {0}", fullPath);
                Log(LogWriter.LogEventType.DEBUG, "User {0}", username);

                proc.StartInfo.FileName = fullPath;
                proc.StartInfo.Arguments = string.Format("-localreadtheweb{0}{1}",
                                                            string.IsNullOrEmpty(username) ? string.Empty : string.Format(" -user {0}", QuoteArgument(username)),
                                                            string.IsNullOrEmpty(password) ? string.Empty : string.Format(" -pwd {0}", QuoteArgument(password)));
                // The process object started here is not kept. _k3Process is set only from the
                // process id that K3 reports.
                proc.StartInfo.UseShellExecute = true;
                proc.Start();

                int waitCount = 0;
                while (waitCount < maxWaitIntervals)
                {
                    waitCount++;
                    //Wait for k3 to load and respond...
                    Thread.Sleep(2000);
                    //We might have returned due to an invalid authentication attempt by the user - slight race condition here.
                    if (_userAuthReceivedFalse)
                        return;

                    if (_k3Process != null)
                    {
                        Log(LogWriter.LogEventType.VERBOSE, "K3 found running after {0} tries.", waitCount);
                        break;
                    }
                }
                if (_k3Process == null)
                {
                    Log(LogWriter.LogEventType.ERROR, "K3 NOT found running after {0} tries!", waitCount);
                    // A timeout is treated as a bad login only when credentials were required.
                    if (_authenticationMethod != RtwAuthenticationMethod.NONE)
                    {
                        _userAuthReceivedFalse = true;
                        Log(LogWriter.LogEventType.ERROR, "K3 Failed to start - username or password could be invalid.");
                    }
                }
            }
        }

        /**
         * Quote a single command line argument so that it is passed to K3 as one value.
         * @function QuoteArgument
         * @param value - the raw argument value
         * @return {string} - the quoted argument
         */
        private static string QuoteArgument(string value)
        {
            string escaped = Regex.Replace(value, @"(\\*)""", @"$1$1\""");
            escaped = Regex.Replace(escaped, @"(\\+)$", "$1$1");
            return "\"" + escaped + "\"";
        }

        //There are a few times when we need to start K3 manually and then submit a message to look for K3 with a timeout and pause if none is present.
        /**
         * If there is an existing K3 connection - we already started K3000 from the host - check the reply for our expected processId.
         * @function TestForRunningK3Process
         * @param msg
         * @return
         */
        private static bool TestForRunningK3Process(ReadTheWebMessage msg)
        {
            Log(LogWriter.LogEventType.INFO, "Testing for currently running K3 process.");

            if (msg == null)
                throw new ArgumentException("The supplied message cannot be null.", nameof(msg));

            bool authenticated = msg.messageEvent == MessageEvent.AuthChanged ? Convert.ToBoolean(msg.GetRequestDataField("authenticated")) : true;

            _userAuthReceivedFalse = !authenticated;
            // -100 is the marker for "no process because not authenticated", so the validity check
            // below lets it through.
            int processId = authenticated ? Convert.ToInt32(msg.GetRequestDataField("processId")) : -100;

            if (processId <= 0 && processId != -100)
                throw new ArgumentException("The supplied new process id is invalid.");

            // A different id, or none, means the tracked process is stale. It is killed so only
            // one K3 belongs to this host.
            if ((_k3Process == null ? -1 : _k3Process.Id) != processId)
            {
                if (_k3Process != null && !_k3Process.HasExited)
                    _k3Process.Kill();

                _k3Process = null;
                if (authenticated)
                {
                    Log(LogWriter.LogEventType.VERBOSE, "Pairing with currently running K3 process : processId = {0}.", processId);
                    //Start sending messages to this process as well
                    _k3Process = System.Diagnostics.Process.GetProcessById(processId);
                }

            }

            return UpdateAuthorizationCredentials(msg);
        }

        /**
        * Byte encode the outgoing message and append the K3 EOF terminator
        * @function prepareK3Message
        * @parameter msg
        */
        private static byte[] PrepareK3Message(string message)
        {
            if (string.IsNullOrEmpty(message))
                message = string.Empty;

            return Encoding.UTF8.GetBytes(message + _eofTerminator);
        }

        /**
         * * Convert the incoming byte buffer to a string and strip off the EOF terminator from the string if it is present.
         * If we have more than one message (bytes > c3 buffer size) we need to reassemble the message in processIncomingK3Message
         * @function TranslateK3Message
         * @parameter bytes - incoming data
         * @paramater byteCount - number of bytes that contain valid data
         * @return {string} -the string form of the data
         */
        private static string TranslateK3Message(byte[] bytes, int byteCount)
        {
            // This checks the buffer size, not byteCount. A zero byteCount still decodes to an
            // empty string.
            if (bytes.Length == 0)
                return string.Empty;

            string reply = Encoding.UTF8.GetString(bytes, 0, byteCount);

            Log(LogWriter.LogEventType.DEBUG, "Translate message has {0} byte count", byteCount);

            if (string.IsNullOrEmpty(reply))
                reply = string.Empty;

            return reply;
        }

        /**
         * Read data from incoming K3 message - We process each data buffer segment received from the stream until we receive the end of transmission
         * character at the end of the string, removing it and returning the aggregated string.
         * @function ProcessIncomingK3Message
         * @parameter {Socket} - data stream
         * @return {string} - Either a k3 event or reply to request from the RTW host.
         */
        private static string ProcessIncomingK3Message(Socket sender)
        {
            var messageSegments = new List<string>();
            // Sized to the socket receive buffer, so a long reply arrives in several segments.
            var bytes = new byte[sender.ReceiveBufferSize + 2];
            string result = string.Empty;

            try
            {
                int byteCount = sender.Receive(bytes);

                while (byteCount > 0)
                {
                    Log(LogWriter.LogEventType.DEBUG, "Received {0} bytes of incoming K3 message.", byteCount);
                    if (ProcessIncomingK3MessageSegment(bytes, byteCount, messageSegments))
                        break;
                    Array.Clear(bytes, 0, bytes.Length);
                    byteCount = sender.Receive(bytes);
                }
            }
            catch (SocketException e)
            {
                Log(LogWriter.LogEventType.EXCEPTION, "ProcessIncomingK3Message SocketException ({0}): {1}", e.SocketErrorCode, e.Message);
            }

            result = string.Join(string.Empty, messageSegments);

            //A chunked message will still end with EOF.  However, this method could be called under other circumstances and may not.
            int eofIndex = result.IndexOf(_eofTerminator);
            // The segments are already trimmed at EOF, so this only catches a marker that spans
            // two receives.
            if (eofIndex > 1)
                result = result.Remove(eofIndex);

            return result;
        }

        //When data arrives from K3 we may receive in segments if the message is long.
        //A segment is terminated by the EOF terminator, so we need to process segments until EOF, AND then
        //reassemble in order.
        //A return of true means we've found the EOF.
        private static bool ProcessIncomingK3MessageSegment(byte[] bytes, int byteCount, IList<string> data)
        {
            if (data == null)
                throw new ArgumentException("A string list is required to process incoming message segments.", nameof(data));

            string result = TranslateK3Message(bytes, byteCount);

            Log(LogWriter.LogEventType.DEBUG, "SEG: '{0}'", result);

            // A marker split across two receives is not found, and reading continues until the
            // peer closes.
            int eofIndex = result.IndexOf(_eofTerminator);
            if (eofIndex > 0)
                result = result.Remove(eofIndex);

            data.Add(result);

            // A bare EOF at the start of a segment (index 0) does not count as found.
            return eofIndex > 0;
        }

        /**
         * Send a message to the K3 service.
         * @function sendMessageToK3
         * @parameter message - message to send
         * @parameter host - K3 host
         * @parameter port - K3 port
         */
        private static void SendMessageToK3(ReadTheWebMessage msg, string host, int port, bool ignoreExistingK3Check = false)
        {
            if (msg == null)
                throw new ArgumentException("The message can not be null.", nameof(msg));

            Log(LogWriter.LogEventType.VERBOSE, "Sending Message To K3 : {0}", GetMessageActionAndId(msg));

            string result = SendMessageToK3(msg.ToString(), host, port, ignoreExistingK3Check);
            // NOK3 means no connection could be made. ERROR means the precondition failed inside
            // the string overload. Other results are "OK", and the reply arrives on the listener
            // thread.
            if (result.StartsWith("NOK3"))
            {
                msg.SetError((int)RtwErrorCode.NO_K3_AVAILABLE, "No K3 ready for connection.");
            }
            if (result.StartsWith("ERROR:"))
            {
                //There could be multiple reasons for no response from K3000.  The one we saw was a test user with empty ("") user name resulted in no return at all - no response AND no error received.
                string message = string.Format("No response from K3000 for request '{0}'{1}", msg.action, result.Replace("ERROR:", " : "));
                // When the K3 check is skipped, this failure is expected during first launch, so
                // nothing is logged.
                if (!ignoreExistingK3Check)
                    Log(LogWriter.LogEventType.ERROR, message);
                msg.SetError((int)RtwErrorCode.NO_K3_RESPONSE, message);
            }
        }

        //Allow string to be sent in case we don't have a ReadTheWebMessage object already constructed
        private static string SendMessageToK3(string message, string host, int port, bool ignoreExistingK3Check = false)
        {
            if (string.IsNullOrEmpty(message))
                throw new ArgumentException("The message string can not be null or empty.", nameof(message));

            // Non-login traffic is refused until K3 has paired, so requests are not sent to a K3
            // that has not authenticated this host.
            if (_k3Process == null && !ignoreExistingK3Check)
            {
                Log(LogWriter.LogEventType.ERROR, "DoSyncRequest called before K3 is active.");
                return "ERROR:Welnemex 3000 is not currently available.";
            }

            // Uses the first address returned for "localhost". That may be IPv6, so K3 must listen
            // on the same family.
            IPAddress ipAdd = Dns.GetHostAddresses(host)[0];
            IPEndPoint HostEndPoint = new IPEndPoint(ipAdd, port);
            Socket socket = new Socket(ipAdd.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            string response = "OK";

            #region Debug stuff
            Log(LogWriter.LogEventType.DEBUG, "Message :  {0}", new ReadTheWebMessage(message).ToLogString());
            #endregion

            byte[] bytes = PrepareK3Message(message);
            int bytesToSend = bytes.Length;

            try
            {
                // A successful pass sends every byte in one Send call, so the loop normally runs
                // once. On some failures it retries Connect with the same socket.
                while (bytesToSend > 0)
                {
                    try
                    {
                        Log(LogWriter.LogEventType.DEBUG, "Connecting to K3:{0}", port);
                        socket.Connect(HostEndPoint);
                        bytesToSend -= socket.Send(bytes);
                        socket.Shutdown(SocketShutdown.Send);
                        _failedConnectionCount = 0;
                    }
                    catch (SocketException e)
                    {
                        response = "NOK3: No connection to K3";
                        // The post-increment counts this failure. Once the count passes the
                        // maximum, the main loop also stops the host.
                        if (ignoreExistingK3Check || _failedConnectionCount++ > _maxFailedConnections)
                        {
                            break;
                        }

                        Log(LogWriter.LogEventType.EXCEPTION, "SendMessageToK3 - Socket Exception ({0}) : {1}", e.SocketErrorCode, e.Message);

                        if (e.SocketErrorCode == SocketError.WouldBlock ||
                            e.SocketErrorCode == SocketError.IOPending ||
                            e.SocketErrorCode == SocketError.NoBufferSpaceAvailable)
                        {
                            // Linear backoff: 1 s, 2 s, 3 s and so on, one step per consecutive
                            // failure.
                            Thread.Sleep(1000 * _failedConnectionCount);
                            Thread.Yield();
                            continue;
                        }
                        break;
                    }
                    catch (IOException e)
                    {
                        if (!ignoreExistingK3Check)
                            Log(LogWriter.LogEventType.EXCEPTION, e.Message);
                    }
                }
            }
            finally
            {
                socket.Close();
            }

            return response;
        }
        #endregion

        #region TCP Listener specific
        /**
         * Thread that handles listening for incoming messages
         * usually events, but it may also be a response to a request.
         * @function IncomingK3MessageHandler
         * @parameter connectionData
         */
        private static void IncomingK3MessageHandler(Object connectionData)
        {
            if (_dieMode)
            {
                //Currently DieMode is ignored in Local version.   Exit main reader instead.
                return;
            }

            Log(LogWriter.LogEventType.VERBOSE, "IncomingRequestHandler started.");

            if (!(connectionData is ConnectData data))
                throw new ArgumentException("The connection data object provided is the wrong type.", nameof(connectionData));

            IPAddress ipAdd = Dns.GetHostAddresses(data.HostName)[0];
            IPEndPoint localHostEndPoint = new IPEndPoint(ipAdd, data.Port);

            try
            {
                _tcpListener = new TcpListener(localHostEndPoint);
                _tcpListener.Start();

                while (_runFlag)
                {
                    TcpClient tcpConnection = _tcpListener.AcceptTcpClient();
                    ReadTheWebMessage msg = new ReadTheWebMessage(ProcessIncomingK3Message(tcpConnection.Client));
                    Log(LogWriter.LogEventType.VERBOSE, "K3 Response Received : {0}", GetMessageActionAndId(msg));
                    Log(LogWriter.LogEventType.DEBUG, "Message : " + msg.ToLogString());

                    //Do some on receive checking...
                    if (!msg.HasError && msg.messageEvent != MessageEvent.Unknown) //This is an event message
                    {
                        msg.ValidateMessage();
                        if (msg.HasError)
                        {
                            Log(LogWriter.LogEventType.ERROR, "Invalid event message received ({0}): {1}", msg.ErrorCode, msg.ErrorMessage);
                        }
                    }

                    // Acknowledged before any processing, so K3 is not blocked while the extension
                    // is written to.
                    try
                    {
                        tcpConnection.Client.Send(PrepareK3Message("ACK"));
                    }
                    catch (SocketException e)
                    {
                        Log(LogWriter.LogEventType.EXCEPTION, "IncomingK3MessageHandler - ACK not sent ({0}): {1}", e.SocketErrorCode, e.Message);
                    }
                    tcpConnection.Close();

                    // For AuthChanged events, TestForRunningK3Process runs here for its side
                    // effects. It sets _k3Process and _userAuthReceivedFalse, which StartK3Process
                    // is polling.
                    if (msg.messageEvent != MessageEvent.AuthChanged || TestForRunningK3Process(msg))
                    {
                        if (msg.messageAction == MessageAction.Authenticate)
                        {
                            //This can happen when K3 is already running and rtwH is started from RTWx.
                            if (_k3Process == null)
                                TestForRunningK3Process(msg);
                            else
                                UpdateAuthorizationCredentials(msg);
                        }

                        SendMessageToWebApp(msg);
                    }
                }
            }
            catch (SocketException e)
            {
                Log(LogWriter.LogEventType.EXCEPTION, "IncomingK3MessageHandler - Socket Exception ({0}: {1}", e.SocketErrorCode, e.Message);
            }
            catch (IOException e)
            {
                Log(LogWriter.LogEventType.EXCEPTION, e.Message);
            }
            finally
            {
                // Also reached after Main has already stopped the listener. Stopping it twice is
                // harmless.
                _tcpListener.Stop();
            }
        }
        #endregion

        #region [Local version only] Handle NET and multi-user authentication using custom login and AuthorizedEntity object

        /**
         * Updates the stored authorization credentials from the message and reports whether they changed.
		 * @function UpdateAuthorizationCredentials
         * @param msg
         * @return
         */
        private static bool UpdateAuthorizationCredentials(ReadTheWebMessage msg)
        {
            if (msg == null)
                throw new ArgumentException("The supplied message cannot be null.", nameof(msg));

            bool authenticated = msg.messageEvent == MessageEvent.AuthChanged ? Convert.ToBoolean(msg.GetRequestDataField("authenticated")) : true;

            Log(LogWriter.LogEventType.DEBUG, "UpdateAuthorizationCredentials: authorized flag returned {0}", authenticated);

            if (!authenticated)
            {
                _authCredentials = null;
                //Try updating the authentication method
                //Check user auth information to determine proper authentication method.
                InitializeAuthenticationMethodAndK3Edition();
                // Logout clears the credentials and re-derives the method, so the extension will
                // ask again.
                return true;
            }

            AuthorizedEntity entity = new AuthorizedEntity()
            {
                displayName = msg.GetRequestDataField("displayName").ToString(),
                licenseType = msg.GetRequestDataField("licenseType").ToString()
            };

            // A valid login needs no further prompting.
            _authenticationMethod = RtwAuthenticationMethod.NONE;

            Log(LogWriter.LogEventType.DEBUG, "Authorization data received: displayName '{0}' - licenseType '{1}'", entity.displayName, entity.licenseType);

            //First attempt to authenticate
            if (_authCredentials == null)
            {
                _authCredentials = entity;
            }
            if (entity.Equals(_authCredentials))
                return false; //No need to update anything
            else
            {
                _authCredentials = entity;
                return true;
            }
        }
        #endregion

        /**
            * Update the values of the installed path and arg passed to K3 in the RTW json files.
            * @function updatePathInLocalReadTheWebJsonFile
            */
        private static bool UpdatePathInLocalReadTheWebJsonFile(string rtwPath, string jsonFile)
        {
            if (string.IsNullOrEmpty(rtwPath) || string.IsNullOrEmpty(jsonFile))
            {
                Log(LogWriter.LogEventType.ERROR,
                    "UpdatePathInLocalReadTheWebJsonFile called with empty path or filename - path {0} : filename {1}",
                    rtwPath == null ? string.Empty : rtwPath, jsonFile == null ? string.Empty : jsonFile);
                return true;
            }
            if (!File.Exists(jsonFile))
            {
                Log(LogWriter.LogEventType.ERROR, "The specified json file {0} does not exist!", jsonFile);
                return true;
            }

            try
            {
                // The trailing separator and doubled backslashes match how the placeholder path is
                // escaped inside the JSON string.
                rtwPath += @"\";
                rtwPath = rtwPath.Replace(@"\", @"\\");
                Log(LogWriter.LogEventType.INFO, "Updating json file {0} with path {1}", jsonFile, rtwPath);
                var text = File.ReadAllText(jsonFile);
                text = text.Replace(@"C:\\Development\\Products\\K3LocalReadTheWebHost\\K3LocalReadTheWebHost\\bin\\", rtwPath);
                File.WriteAllText(jsonFile, text);
            }
            catch (Exception e)
            {
                Log(LogWriter.LogEventType.EXCEPTION, "Failed to update the RTW JSON file {0} Exception message: {1}", jsonFile, e.Message);
                return true;
            }
            return false;
        }

        /**
        * Determines if there is at least one other instance the host running while it is running.
        * @function checkForAdditionalRunningInstance
        */
        private static bool CheckForAdditionalRunningInstance()
        {
            // Matches by process name, so any running program whose process has the same name also
            // counts.
            var processes = Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName);

            return processes.Length != 1;
        }



        /**
         * Conditional logger based on the type of logEvent requested and the INI file logging level settings
         * @function log
         * @parameter eventType - the log event type trying to be logged
         * @parameter format - message and format string
         * @parameter list - parameters to be substituted
         */
        private static void Log(LogWriter.LogEventType eventType, string format, params object[] list)
        {
            // Only events at or above the configured level are logged. OFF must have the highest
            // value so that it suppresses everything.
            if (eventType < _loggingLevel)
                return;

            _logWriter.WriteToLog(eventType, format, list);
        }

    }
}
