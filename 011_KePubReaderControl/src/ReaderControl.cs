/*
 * Hosts an embedded Chromium browser that shows an ePub viewer page, and drives text-to-speech
 * reading of that page through a supplied voice and mark-insertion component. LoadBook recreates
 * the browser, waits until its main frame has loaded, copies the book into a temp directory under
 * a timestamped name and passes that path to the page. The page then posts messages back:
 * LoadingComplete sends the reading parameters, and StringToRead hands a piece of text to the
 * mark-insertion component and speaks the marked result. Each BookmarkEvent moves to the next word
 * in that text, highlights it on the page and raises MagnifyReadWord. SpeechStoppedEvent uses the
 * shared flags _readingStoppedManually, _readingLastTextOnPage and _pageTurnPending to decide
 * whether to continue on the page, turn the page or stop. PrepareForUse is where Cef is
 * initialized, and ReadingRef and InsertMarks must be set before the page sends text to read.
 */
using CefSharp;
using CefSharp.WinForms;
using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using TTSLib;

namespace KePubReaderControl
{
    public partial class ReaderControl : UserControl
    {
        #region EventHandlingAndProperties

        /// <summary>
        /// When false, neither SendDiagnosticMessage overload raises DiagnosticMessage, and the
        /// formatting overload also skips string.Format.
        /// </summary>
        public bool DiagnosticMessagesEnabled { get; set; }

        public event EventHandler<DiagnosticMessageEventArgs> DiagnosticMessage;
        protected virtual void OnDisplayMessage(DiagnosticMessageEventArgs e)
        {
            DiagnosticMessage?.Invoke(this, e);
        }

        /// <summary>
        /// Raised by StopReading unless a page turn is pending, and by SpeechStoppedEvent when a
        /// continuous-mode page turn fails.
        /// </summary>
        public event EventHandler<EventArgs> ReadingStopped;
        protected virtual void OnReadingStopped(EventArgs e)
        {
            ReadingStopped?.Invoke(this, e);
        }

        /// <summary>
        /// Raised once for each word that BookmarkEvent finds in the text being spoken.
        /// </summary>
        public event EventHandler<MagnifyReadWordEventArgs> MagnifyReadWord;
        protected virtual void OnMagnifyReadWord(MagnifyReadWordEventArgs e)
        {
            MagnifyReadWord?.Invoke(this, e);
        }

        /// <summary>
        /// The voice that speaks the text. While it is null, StopTtsReadingInProgress returns
        /// false, so Read returns without asking the page for anything.
        /// </summary>
        public RefereedVoice ReadingRef
        {
            get { return _readingRef; }
            set { _readingRef = value; }
        }

        /// <summary>
        /// Write-only. ProcessStringToReadMessage uses it to turn each string from the page into
        /// the marked text that is spoken, so it must be set before the first StringToRead message.
        /// </summary>
        public AxTTSLib.AxInsertMarks InsertMarks 
        { 
            set { _insertMarks = value;  }
        }

        #endregion

        #region CommonDataFields

        /// <summary>
        /// Base directory under which Settings.BOOK_PAGE_ROOT and Settings.BOOK_TEMP_DIRECTORY hold
        /// the temp copy of the loaded book.
        /// </summary>
        private string _readerControlRootDirectory = string.Empty;

        /// <summary>
        /// Its description is sent unquoted as a script argument by SetReadingParameters,
        /// FastFoward and Rewind.
        /// </summary>
        private ReadingUnit _currentReadingUnit = ReadingUnit.SENTENCE;

        private ReadingMode _currentReadingMode = ReadingMode.CONTINUOUS;

        /// <summary>
        /// Replaced each time the page reports NewSelectionDetected; cleared by LoadBook.
        /// </summary>
        private string _currentSelectedText = string.Empty;

        /// <summary>
        /// Colour text without the leading '#', which is added when it is sent to the page. Read
        /// sends the colours only when both this field and _unitHighlightColor are non-empty.
        /// </summary>
        private string _wordHighlightColor = string.Empty;

        private string _unitHighlightColor = string.Empty;

        /// <summary>
        /// File name of the current temp copy, not the source path. CleanUpTempDirectory deletes
        /// only the file with this exact name.
        /// </summary>
        private string _loadedFileName = string.Empty;

        /// <summary>
        /// Plain text of the string being spoken. The word indices from BookmarkEvent point into
        /// this string, not into _markedText.
        /// </summary>
        private string _textToRead = string.Empty;

        private string _markedText = string.Empty;

        /// <summary>
        /// Font size as a percentage, so 100 is the default and 105 becomes "105%" on the page.
        /// </summary>
        private int _currentFontSize = 100;

        private int _fontDelta = 5;

        #endregion

        #region PrivateDataFields

        /// <summary>
        /// Static, so Cef is initialized at most once per process no matter how many controls
        /// exist.
        /// </summary>
        private static bool CefHasBeenInitialized;
        private TTSLib.RefereedVoice _readingRef;
        private AxTTSLib.AxInsertMarks _insertMarks;
        /// <summary>
        /// Replaced with a new instance on every LoadBook.
        /// </summary>
        private ChromiumWebBrowser _browser;
        private ChromeWidgetMessageInterceptor _chromeWidgetMessageInterceptor;
        /// <summary>
        /// Holds the result of the most recent GetAllTextByChapter call.
        /// </summary>
        private AudioFileDataManager _audioFileDataManager;


        //
        // Flags related to the browser control.
        //
        // Completed when the main frame has loaded; a new one is made for each browser.
        private TaskCompletionSource<bool> _browserLoaded;

        /// <summary>
        /// Script calls and ShowDevTools check this. It is false before the first LoadBook and
        /// again during each reload, until the new browser's main frame loads.
        /// </summary>
        private bool _browserIsReady => _browserLoaded != null && _browserLoaded.Task.IsCompleted;



        //
        // Flags related to the reading process.
        //

        private bool _readingStoppedManually;

        /// <summary>
        /// Copied from each StringToRead message. SpeechStoppedEvent reads it to decide between
        /// continuing on the same page and turning the page.
        /// </summary>
        private bool _readingLastTextOnPage;

        // Set when speech ends on the last text of a page in continuous mode: the page turn that
        // follows decides whether reading goes on, so that stop raises no ReadingStopped.
        private bool _pageTurnPending;

        /// <summary>
        /// Index in _textToRead where the next word search begins. It is reset to 0 for each new
        /// string and advanced by Utilities.GetNextWord through its out argument.
        /// </summary>
        private int _nextWordIndex;

        #endregion

        #region ConstructorsInitializationDestructors

        /// <summary>
        /// Only stores the settings and builds the designer layout. No browser exists until
        /// LoadBook, so script calls fail until a book has been loaded.
        /// </summary>
        public ReaderControl(String readerControlRootDirectory, ReadingUnit unit, ReadingMode mode, 
            string wordHighlightColor = "", string unitHighlightColor = "")
        {
            _readerControlRootDirectory = readerControlRootDirectory;
            _currentReadingUnit = unit;
            _currentReadingMode = mode;
            _wordHighlightColor = wordHighlightColor;
            _unitHighlightColor = unitHighlightColor;

            InitializeComponent();

            SendDiagnosticMessage("Component Initialization Complete - ReadingUnit: {0}  ReadingMode: {1}.",
                EnumEx.GetDescription(_currentReadingUnit), EnumEx.GetDescription(_currentReadingMode));
        }

        /// <summary>
        /// Detaches the six browser handlers and deletes the temp copy of the book.
        /// OnHandleDestroyed also calls it, so it can run more than once.
        /// </summary>
        public void ShutDown()
        {
            SendDiagnosticMessage("The is the application closing clean up");

            WireBrowserControlEvents(_browser, true);

            CleanUpTempDirectory();
        }

        protected override void OnHandleDestroyed(EventArgs e)
        {
            base.OnHandleDestroyed(e);

            ShutDown();
        }

        #endregion

        #region PrivateInitDestroyMethods

        /// <summary>
        /// Guarded by the static flag, so later calls return before touching Cef settings.
        /// </summary>
        private static void InitializeCef()
        {
            if (CefHasBeenInitialized)
            {
                return;
            }

            Cef.EnableHighDPISupport();
            var settings = new CefSettings();
            // The browser cache is kept in a fixed folder under the user's local application data.
            settings.CachePath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CefSharp.Welnemex3000\\Cache");
            // Adds the Chromium command-line switch that enables media streams.
            settings.CefCommandLineArgs.Add("enable-media-stream");
            Cef.Initialize(settings, performDependencyCheck: true, browserProcessHandler: null);

            CefHasBeenInitialized = true;
        }

        /// <summary>
        /// Does nothing unless InitializeCef has run. The flag is not cleared afterwards.
        /// </summary>
        public static void ShutdownCef()
        {
            if (CefHasBeenInitialized)
            {
                Cef.Shutdown();
            }
        }

        /// <summary>
        /// Creates the completion source before the browser, so that the FrameLoadEnd handler below
        /// completes the source that belongs to this browser.
        /// </summary>
        private void InitializeBrowser()
        {
            _browserLoaded = new TaskCompletionSource<bool>();

            // The viewer page is fetched from a local HTTP server, which must already be serving
            // it for LoadBook to finish.
            var welnemexReaderBrowserUrl = @"http://localhost:8080/epubViewer.html";
            _browser = new ChromiumWebBrowser(welnemexReaderBrowserUrl);

            WireBrowserControlEvents(_browser);

            // These inline handlers are attached in addition to the ones from
            // WireBrowserControlEvents, so ShutDown does not detach them.
            _browser.LoadingStateChanged += (sender, args) =>
            {
                if (args.IsLoading == false)
                {
                    SendDiagnosticMessage("LoadingStateChanged - All resources have been loaded.");
                }
            };

            // FrameLoadEnd fires for every frame, including sub-frames. Only the main frame marks
            // the browser as ready.
            _browser.FrameLoadEnd += (sender, args) =>
            {
                if (args.Frame.IsMain)
                {
                    SendDiagnosticMessage("MainFrame finished loading.");

                    string versions = string.Format("Chromium: {0}, CEF: {1}, CefSharp: {2}", Cef.ChromiumVersion, Cef.CefVersion, Cef.CefSharpVersion);
                    string arch = Environment.Is64BitProcess ? "x64" : "x86";
                    string environment = String.Format("Environment: {0}", arch);
                    SendDiagnosticMessage("{0}, {1}", versions, environment);

                    // This is the only place that marks the browser ready, and each
                    // InitializeBrowser starts a browser that is not.
                    _browserLoaded.TrySetResult(true);
                }
            };

            // Add it to the form and fill it to the form window.
            _browser.Parent = this;

            // The panel is docked to fill the control, so the browser takes up the control's whole
            // area.
            _viewPanel.Controls.Add(_browser);

            _viewPanel.PerformLayout();

            SendDiagnosticMessage("BrowserForm has been initialized!");
        }

        /// <summary>
        /// Adds or removes the same six handlers. A null browser, as when ShutDown runs before any
        /// LoadBook, makes it do nothing.
        /// </summary>
        private void WireBrowserControlEvents(ChromiumWebBrowser browser, bool remove = false)
        {
            if (browser == null)
            {
                return;
            }
            else if (remove)
            {
                browser.IsBrowserInitializedChanged -= OnIsBrowserInitializedChanged;
                browser.LoadingStateChanged -= OnLoadingStateChanged;
                browser.ConsoleMessage -= OnBrowserConsoleMessage;
                browser.StatusMessage -= OnBrowserStatusMessage;
                browser.TitleChanged -= OnBrowserTitleChanged;
                browser.JavascriptMessageReceived -= OnBrowserJavascriptMessageReceived;
            }
            else
            {
                browser.IsBrowserInitializedChanged += OnIsBrowserInitializedChanged;
                browser.LoadingStateChanged += OnLoadingStateChanged;
                browser.ConsoleMessage += OnBrowserConsoleMessage;
                browser.StatusMessage += OnBrowserStatusMessage;
                browser.TitleChanged += OnBrowserTitleChanged;
                browser.JavascriptMessageReceived += OnBrowserJavascriptMessageReceived;
            }
        }

        #endregion

        #region InternalUtilityMethods

        /// <summary>
        /// Adds a day-to-millisecond stamp before the extension. For example, "book.epub" at day
        /// 07, 13:45:12.345 becomes "book_07134512345.epub". Two calls in the same millisecond, or
        /// a month apart at the same moment, give the same name.
        /// </summary>
        private static string GenerateUniqueFileName(string sourceFileName)
        {
            if (string.IsNullOrEmpty(sourceFileName))
            {
                throw new ArgumentException("The source filename cannot be null or empty.");
            }

            return string.Format("{0}_{1}{2}",
                Path.GetFileNameWithoutExtension(sourceFileName),
                DateTime.Now.ToString("ddHHmmssfff"),
                Path.GetExtension(sourceFileName));
        }

        /// <summary>
        /// Returns early when no book has been loaded or the directory is missing. Any other files
        /// in the temp directory are left in place.
        /// </summary>
        private void CleanUpTempDirectory()
        {
            if (string.IsNullOrEmpty(_loadedFileName))
            {
                return;
            }

            var tempFilesDirectory = Path.Combine(_readerControlRootDirectory, Settings.BOOK_PAGE_ROOT, Settings.BOOK_TEMP_DIRECTORY);
            if (!Directory.Exists(tempFilesDirectory))
            {
                return;
            }

            foreach (var file in Directory.EnumerateFiles(tempFilesDirectory))
            {
                // Compares the file name only, with ordinal, case-sensitive equality, and stops at
                // the first match.
                if (Path.GetFileName(file) == _loadedFileName)
                {
                    File.Delete(file);
                    break;
                }
            }
        }

        private void SendDiagnosticMessage(string msg)
        {
            if (DiagnosticMessagesEnabled)
            {
                OnDisplayMessage(new DiagnosticMessageEventArgs()
                {
                    Message = msg
                });
            }
        }

        /// <summary>
        /// Checks the flag before formatting, so no string.Format work is done while messages are
        /// disabled.
        /// </summary>
        private void SendDiagnosticMessage(string fmt, params object[] args)
        {
            if (DiagnosticMessagesEnabled)
            {
                SendDiagnosticMessage(string.Format(fmt, args));
            }
        }

        /// <summary>
        /// The end index is inclusive, so start 4 and end 8 yield a 5-character word. When
        /// GetNextWord finds nothing, both indices stay -1 and the range check returns without
        /// raising the event.
        /// </summary>
        private void GenerateMagnifierWordEvent(string textToRead, int wordStartIndex, int wordEndIndex)
        {
            if (string.IsNullOrEmpty(textToRead))
            {
                return;
            }

            if (wordStartIndex < 0 || wordEndIndex < 0 || wordEndIndex < wordStartIndex)
            {
                return;
            }

            var word = textToRead.Substring(wordStartIndex, wordEndIndex - wordStartIndex + 1);

            SendDiagnosticMessage("Magnifier Word: {0}", word);

            OnMagnifyReadWord(new MagnifyReadWordEventArgs()
            {
                ReadWord = word
            });
        }

        /// <summary>
        /// Returns false only when there is no voice. Otherwise it returns true whether or not
        /// speech was actually playing, and Read relies on this to go ahead.
        /// </summary>
        private bool StopTtsReadingInProgress()
        {
            if (_readingRef == null)
            {
                return false;
            }

            if (_readingRef.IsSpeaking())
            {
                _readingRef.ShutUpAll();
            }

            return true;
        }

        #endregion

        #region ReaderControlMethods

        /// <summary>
        /// Appends a missing semicolon, so "pauseReading()" is sent as "pauseReading();". An empty
        /// string throws only after the readiness check, so before the page has loaded even empty
        /// input returns a failed response.
        /// </summary>
        private Task<JavascriptResponse> EvaluateJavascriptFunction(String f)
        {
            // Every script call depends on this flag, which is set only when the main frame
            // finishes loading, so calls made before that fail without reaching the page.
            if (!_browserIsReady)
            {
                return Task.FromResult(new JavascriptResponse { Success = false, Message = "The CEF browser has not been initialized prior to requesting a function evaluation." });
            }

            if (string.IsNullOrEmpty(f))
            {
                throw new ArgumentException("An empty function string cannot be evaluated.");
            }

            if (!f.EndsWith(";"))
            {
                f += ";";
            }

            return _browser.GetMainFrame().EvaluateScriptAsync(f);
        }

        /// <summary>
        /// With no arguments the format string is used as it is, so script text with braces is not
        /// run through string.Format. With arguments, {0} and the rest are filled in by
        /// string.Format.
        /// </summary>
        private Task<JavascriptResponse> EvaluateJavascriptFunction(String fmt, params object[] args)
        {
            var fnToEval = args.Length == 0 ? fmt : string.Format(fmt, args);

            return EvaluateJavascriptFunction(fnToEval);
        }

        private void HandleReadingStoppedMessage()
        {
            SendDiagnosticMessage("HandleReadingStoppedMessage");
        }

        /// <summary>
        /// Sends the unit and mode descriptions without quotes, so the page receives their text as
        /// script expressions. The response is only logged.
        /// </summary>
        private async void SetReadingParameters()
        {
            var response = await EvaluateJavascriptFunction("setReadingParams('Heather - US English', 2, {0}, {1}, {2});",
                this._currentReadingUnit.GetDescription(),
                this._currentReadingMode.GetDescription(),
                1);

            SendDiagnosticMessage("SetReadingParameters-> Msg: {0}, Result: {1}, Success: {2}", 
                response.Message, response.Result, response.Success);
        }

        /// <summary>
        /// Stops any speech first. It then either asks the page to continue on the same page or
        /// sends the highlight colours and starts a new calculation. The page answers by posting a
        /// StringToRead message, which begins the actual speech.
        /// </summary>
        private async void Read(bool continueReading = false)
        {
            SendDiagnosticMessage("Read called with continueReading: {0}", continueReading);

            // Stop the reader just in case...
            var readerStopped = StopTtsReadingInProgress();

            //
            // Read Strategies:
            // 1) Determine the reading unit of text which needs to be processed.
            // 2) Begin processing the text utilizing the new reading unit value.
            //

            if (!readerStopped)
            {
                return;
            }

            if (continueReading)
            {
                await EvaluateJavascriptFunction("continueReadingTextOnSamepage();");
            }
            else
            {
                if (!String.IsNullOrEmpty(this._wordHighlightColor) && !String.IsNullOrEmpty(this._unitHighlightColor))
                {
                    // The unit colour is passed first and the word colour second, the same order
                    // UpdateHighlightColors uses.
                    await EvaluateJavascriptFunction("changeDualHighlightColor('#{0}', '#{1}');", this._unitHighlightColor, this._wordHighlightColor);
                }

                await EvaluateJavascriptFunction("calculateAndStartReading();");
            }
        }

        /// <summary>
        /// Clears the text, marked text and word index before parsing. After an empty message, or
        /// one without text, no old text is left for BookmarkEvent to highlight.
        /// </summary>
        private void ProcessStringToReadMessage(string message)
        {
            _markedText = String.Empty;
            _textToRead = String.Empty;
            _nextWordIndex = 0;

            if (string.IsNullOrEmpty(message))
            {
                return;
            }

            
            // Deserialization is done with Json.NET, and an invalid JSON string throws from here.
            var jsonObj = JsonConvert.DeserializeObject<ReadResponseMessage>(message);
            if (jsonObj != null)
            {
                _textToRead = jsonObj.StringToSendToTTS;
                if (string.IsNullOrEmpty(_textToRead))
                {
                    return;
                }

                // This flag decides, in SpeechStoppedEvent, whether finishing this string turns the
                // page.
                _readingLastTextOnPage = jsonObj.IsLastTextOnPage;

                _insertMarks.RepeatLimit = 4;
                _insertMarks.FirstMark = 0;
                _insertMarks.Ctltext = _textToRead;
                // MarkedText is read only after Ctltext is assigned, so it reflects the string
                // just received.
                _markedText = _insertMarks.MarkedText;

                SendDiagnosticMessage("TTR: {1}{0}MKT: {2}", Environment.NewLine, _textToRead, _markedText);

                // Highlights the first word before speech starts. Later bookmark events from the
                // host move on from there.
                BookmarkEvent(0);

                // Speaks the marked version of the text. The word positions still refer to the
                // unmarked _textToRead.
                _readingRef.Speak(_markedText);
            }
        }

        /// <summary>
        /// Stops reading before resizing, so the text layout changes while speech is halted. For
        /// example, 110 is sent as setFontSize("110%").
        /// </summary>
        private async void SendSetFontSize(int fontSize)
        {
            StopReading();

            await EvaluateJavascriptFunction("setFontSize(\"{0}%\");", fontSize);
        }
        #endregion

        #region PublicInterfaceMethods

        public void PrepareForUse()
        {
            InitializeCef();

            // Hides the placeholder label. As a result, LoadBook adds the file name to the label
            // only when PrepareForUse was never called.
            _designerPlacementLabel.Visible = false;
        }

        public void ShowDevTools()
        {
            if (_browserIsReady)
            {
                _browser.ShowDevTools();
            }
        }

        /// <summary>
        /// The order matters: stop speech, replace the browser, wait for its main frame, clear the
        /// previous temp copy, copy the new book, record its name, then pass the path to the page.
        /// </summary>
        public async void LoadBook(String sourceFilePath)
        {
            System.Diagnostics.Trace.TraceInformation("ReaderControl LoadBook Entry");
            // Stops the voice directly rather than through StopReading, so no pauseReading call is
            // made and no ReadingStopped event is raised while the old browser is being replaced.
            StopTtsReadingInProgress();

            _readingStoppedManually = false;
            _currentSelectedText = string.Empty;

            if (_browser != null)
            {
                this._viewPanel.Controls.Remove(_browser);
                _browser.Dispose();
                _browser = null;
            }

            InitializeBrowser();
            // Waits, without blocking the UI, until FrameLoadEnd for the main frame sets the flag;
            // every script call below fails until then. If the page never loads, the book is not
            // loaded.
            await _browserLoaded.Task;

            // Runs while _loadedFileName still names the previous copy, so that copy is deleted
            // before the new name replaces it.
            CleanUpTempDirectory();

            var tempFileName = GenerateUniqueFileName(Path.GetFileName(sourceFilePath));
            var tempFilesLocation = Path.Combine(_readerControlRootDirectory, Settings.BOOK_PAGE_ROOT, Settings.BOOK_TEMP_DIRECTORY);
            if (!Directory.Exists( tempFilesLocation ))
            {
                Directory.CreateDirectory(tempFilesLocation);
            }

            var tempFilePath = Path.Combine(tempFilesLocation, tempFileName);
            // The name is timestamped, so the file normally does not exist yet. File.Copy throws
            // when the source path is missing.
            if (!File.Exists(tempFilePath))
            {
                File.Copy(sourceFilePath, tempFilePath);
            }

            this._loadedFileName = tempFileName;

            SendDiagnosticMessage("Loading book {0} ... ", tempFileName);

            if (this._designerPlacementLabel.Visible)
            {
                this._designerPlacementLabel.Text = this._designerPlacementLabel.Text + " " + this._loadedFileName;
            }

            // The page receives a path relative to the page root, for example
            // "<BOOK_TEMP_DIRECTORY>/book_07134512345.epub".
            await EvaluateJavascriptFunction("setBooksURL(\"{0}/{1}\");", Settings.BOOK_TEMP_DIRECTORY, tempFileName);
        }

        public void Read()
        {
            // Clears the manual-stop flag, so the SpeechStoppedEvent at the end of this reading is
            // acted on rather than ignored.
            _readingStoppedManually = false;

            Read(false);
        }

        /// <summary>
        /// Each call moves exactly one word forward from _nextWordIndex, whatever markPosition is;
        /// markPosition is only logged. The highlight call is not awaited.
        /// </summary>
        public void BookmarkEvent(int markPosition)
        {
            int wordStartIndex = -1;
            int wordEndIndex = -1;
            if (Utilities.GetNextWord(_textToRead, _nextWordIndex, out wordStartIndex, out wordEndIndex, out _nextWordIndex))
            {
                // Highlight the currently read word.
                EvaluateJavascriptFunction("reader.onWordStart({0}, {1});", wordStartIndex, wordEndIndex);
            }

            SendDiagnosticMessage("Mrk: {1}{0}StartIdx: {2} EndIdx: {3}  NextWrdIdx: {4}", Environment.NewLine, markPosition, wordStartIndex, wordEndIndex, _nextWordIndex);

            // Generate an event to send to the magnifier window...
            GenerateMagnifierWordEvent(_textToRead, wordStartIndex, wordEndIndex);
        }

        public async void StopReading()
        {
            // Set before the voice is stopped, so the SpeechStoppedEvent that the stop causes is
            // ignored once and the flag is then cleared.
            _readingStoppedManually = true;
            bool pageTurnPending = _pageTurnPending;
            // Cleared before the await, so a pending turn is used up by this one stop, and any
            // later StopReading raises ReadingStopped as usual.
            _pageTurnPending = false;

            StopTtsReadingInProgress();

            await EvaluateJavascriptFunction("pauseReading();");

            // When speech ended on the last text of a page in continuous mode the page turn is
            // still pending, so ReadingStopped is raised only when the page cannot advance.
            if (!pageTurnPending)
            {
                OnReadingStopped(EventArgs.Empty);
            }
        }

        public bool IsReading()
        {
            // True only while a voice is set and reports that it is speaking.
            return _readingRef != null && _readingRef.IsSpeaking();
        }

        public string GetCurrentlySelectedText()
        {
            return this._currentSelectedText.Trim();
        }

        /// <summary>
        /// Returns the selection up to its first whitespace character, so a selection of "  hello
        /// world " gives "hello".
        /// </summary>
        public string GetCurrentlySelectedWord()
        {
            string curSelectedWord = GetCurrentlySelectedText();
            if (GetCurrentlySelectedText().Any(char.IsWhiteSpace))
            {
                int count = curSelectedWord.TakeWhile(c => !Char.IsWhiteSpace(c)).Count();
                curSelectedWord = curSelectedWord.Substring(0, count);
            }

            return curSelectedWord;
        }

        /// <summary>
        /// Starts the spine collection on the page without waiting for it, then waits synchronously
        /// for getAllText and returns the result as a string.
        /// </summary>
        public string GetAllText()
        {
            // start by setting up the spine ready for collecting the text.
            EvaluateJavascriptFunction("getAllTextFromSpine();");

            // Then get all the text
            var allTextResponse = this.EvaluateJavascriptFunction("getAllText();");

            return allTextResponse.Result.Result.ToString();
        }

        public List<ChapterData> GetAllTextByChapter()
        {
            var getpagesResponse = this.EvaluateJavascriptFunction("getAllTextByChapter()");
            // A null script result becomes an empty string before it reaches AudioFileDataManager.
            var getPagesResult = (getpagesResponse.Result.Result != null) ? (getpagesResponse.Result.Result.ToString()) : string.Empty;
            _audioFileDataManager = new AudioFileDataManager(getPagesResult);
            var chaptersData = _audioFileDataManager.GetChapterData();
            // When only one chapter is found, that chapter is replaced with the whole book's text
            // under the title "All Text".
            if (chaptersData.Count == 1)
            {
                var allText = this.GetAllText();
                chaptersData[0].ResetData("All Text", allText);
            }

            return chaptersData;
        }

        /// <summary>
        /// Like Rewind, NextPage and PreviousPage, it stops reading first, which sets the
        /// manual-stop flag so the speech end that follows does not continue reading.
        /// </summary>
        public async void FastFoward()
        {
            StopReading();

            await this.EvaluateJavascriptFunction("reader.fastForward({0});", _currentReadingUnit.GetDescription());
        }

        public async void Rewind()
        {
            StopReading();

            await this.EvaluateJavascriptFunction("reader.rewind({0});", _currentReadingUnit.GetDescription());
        }

        public async void NextPage()
        {
            StopReading();

            await EvaluateJavascriptFunction("goNextPage();");
        }

        public async void PreviousPage()
        {
            StopReading();

            await EvaluateJavascriptFunction("goPreviousPage();");
        }

        public void IncreaseFontSize()
        {
            // No upper limit is applied here, unlike SetFontSize. For example, 100 becomes 105.
            _currentFontSize = _currentFontSize + _fontDelta;
            this.SendSetFontSize(_currentFontSize);
        }

        public void DecreaseFontSize()
        {
            // For example, 100 becomes 95 and is sent to the page. From 5 the size drops to 0, is
            // clamped there, and nothing is sent.
            _currentFontSize = _currentFontSize - _fontDelta;
            if (_currentFontSize <= 0)
            {
                _currentFontSize = 0;
            }
            else
            {
                SendSetFontSize(_currentFontSize);
            }
        }

        public void SetFontSize(int newSize)
        {
            // Sizes from 30 to 500 inclusive are accepted. Any other value is ignored, and the
            // current size stays as it is.
            if(newSize < 30 || newSize > 500)
            {
                return;
            }
            _currentFontSize = newSize;
            SendSetFontSize(_currentFontSize);
        }

        public void DefaultFontSize()
        {
            _currentFontSize = 100;
            SendSetFontSize(_currentFontSize);
        }

        /// <summary>
        /// Stops reading, stores the mode and sends the parameters again. UpdateReadingUnit follows
        /// the same steps for the unit.
        /// </summary>
        public void UpdateReadingMode(ReadingMode mode)
        {
            this.SendDiagnosticMessage("Setting reading mode to {0}", mode.GetDescription());

            this.StopReading();
            this._currentReadingMode = mode;
            this.SetReadingParameters();
        }

        public void UpdateReadingUnit(ReadingUnit unit)
        {
            this.SendDiagnosticMessage("Setting reading unit to {0}", unit.GetDescription());

            this.StopReading();
            this._currentReadingUnit = unit;
            this.SetReadingParameters();
        }

        /// <summary>
        /// Stores both colours and sends them in unit-then-word order before sending the reading
        /// parameters again.
        /// </summary>
        public async void UpdateHighlightColors(string wordHighlightColor, string unitHighlightColor)
        {
            this.SendDiagnosticMessage("Setting highlight colors to Word: {0} Unit: {1}", wordHighlightColor, unitHighlightColor);

            this.StopReading();
            this._wordHighlightColor = wordHighlightColor;
            this._unitHighlightColor = unitHighlightColor;
            await EvaluateJavascriptFunction("changeDualHighlightColor('#{0}', '#{1}');", unitHighlightColor, wordHighlightColor);
            this.SetReadingParameters();
        }

        /// <summary>
        /// Converts the numeric colours to text through Utilities, then uses the string overload.
        /// </summary>
        public void UpdateHighlightColors(int wordHighlightColor, int unitHighlightColor)
        {
            var wordHighlightColorRGB = Utilities.TranslateColorValueToRGB(wordHighlightColor);
            var unitHighlightColorRGB = Utilities.TranslateColorValueToRGB(unitHighlightColor);

            UpdateHighlightColors(wordHighlightColorRGB, unitHighlightColorRGB);
        }

        /// <summary>
        /// A manual stop is ignored once. Speech that ends on the last text of a page turns the
        /// page in continuous mode and stops otherwise. Speech that ends elsewhere on the page
        /// continues in continuous mode and stops otherwise.
        /// </summary>
        public void SpeechStoppedEvent()
        {
            SendDiagnosticMessage("SpeechStoppedEvent - readingLastTextOnPage: {0} readingStoppedManually: {1}",
                _readingLastTextOnPage, _readingStoppedManually);

            // *** reset this flag right away.
            if (_readingStoppedManually)
            {
                // we only want to handle this event
                // if speech stopped on its own, not because we called Stop.
                SendDiagnosticMessage("Resetting readingStoppedManually flag");
                _readingStoppedManually = false;
                return;
            }

            // All that's left to check for is whether or not we are
            // reading the last text on the current page AND moving to the next page
            // is part of the last reading operation.
            if (_readingLastTextOnPage)
            {
                // if we are on the last text, and we get this event, then we need to
                // clean up.
                _pageTurnPending = _currentReadingMode == ReadingMode.CONTINUOUS;
                // The pending flag was just set in continuous mode, so this StopReading raises no
                // ReadingStopped. It also sets the manual-stop flag, which the Read() call in the
                // continuation clears again.
                StopReading();
                if (_currentReadingMode == ReadingMode.CONTINUOUS)
                {
                    // The continuation runs on the UI thread, where Read and OnReadingStopped
                    // belong.
                    EvaluateJavascriptFunction("goNextPage();").ContinueWith((t) =>
                    {
                        if (t.Result.Success)
                        {
                            // Uses the public Read, which clears the manual-stop flag and starts a
                            // new calculation on the new page.
                            Read();
                        }
                        else
                        {
                            // The page did not turn, so a later speech end is not taken for the end
                            // of a page.
                            _readingLastTextOnPage = false;
                            OnReadingStopped(EventArgs.Empty);
                        }
                    }, TaskScheduler.FromCurrentSynchronizationContext());
                }
            }
            else
            {
                //
                // if we are NOT on the last text for a page, and we get this event, then we need to
                // keep on the reading.
                //
                if (_currentReadingMode == ReadingMode.CONTINUOUS)
                {
                    // indicate that we want to continue reading from the last bookmark event.
                    Read(true);
                }
                else
                {
                    // if the reading mode is not continuous, and we got this event, then
                    // the currently defined behavior for this condition is to stop.
                    StopReading();
                }
            }
        }

        #endregion

        #region BrowserEventHandlers

        /// <summary>
        /// Runs once the browser is created. It starts the search for the widget handle and moves
        /// focus to the browser on the UI thread.
        /// </summary>
        private void OnIsBrowserInitializedChanged(object sender, EventArgs e)
        {
            SendDiagnosticMessage("OnIsBrowserInitializedChanged EVENT");

            // Browser is ready...
            var b = ((ChromiumWebBrowser)sender);

            this.SetupChromeWidgetMessageInterceptor();
            
            this.InvokeOnUiThreadIfRequired(() => b.Focus());
        }
        private void OnBrowserConsoleMessage(object sender, ConsoleMessageEventArgs args)
        {
            SendDiagnosticMessage("Line: {0}, Source: {1}, Message: {2}", args.Line, args.Source, args.Message);
        }

        private void OnBrowserStatusMessage(object sender, StatusMessageEventArgs args)
        {
            SendDiagnosticMessage("OnBrowserStatusMessage received");
        }

        private void OnLoadingStateChanged(object sender, LoadingStateChangedEventArgs args)
        {
            SendDiagnosticMessage("OnLoadingStateChanged received");
        }

        private void OnBrowserTitleChanged(object sender, TitleChangedEventArgs args)
        {
            // Copies the page title to the control's Text on the UI thread.
            this.InvokeOnUiThreadIfRequired(() => this.Text = args.Title);
        }

        /// <summary>
        /// Messages that convert to JavascriptMessageData are dispatched by type. Any other
        /// non-null message is only logged.
        /// </summary>
        private void OnBrowserJavascriptMessageReceived(object sender, JavascriptMessageReceivedEventArgs e)
        {
            if (e.Message == null)
            {
                return;
            }

            var eventMsg = e.ConvertMessageTo<JavascriptMessageData>();
            if (eventMsg != null)
            {
                switch (eventMsg.MsgType)
                {
                    case MessageType.LoadingComplete:
                        this.SendDiagnosticMessage("jsMsg: Loading complete - setting reading parameters.");

                        // This will prepare the epubReader for reading by correctly setting up reading parameters
                        SetReadingParameters();
                        break;
                    case MessageType.ReadingStopped:
                        SendDiagnosticMessage("jsMsg: Reading stopped - setting controls.");

                        // This will handle a reader generated reading stopped message
                        HandleReadingStoppedMessage();
                        break;
                    case MessageType.StringToRead:
                        var message = eventMsg.Message;
                        SendDiagnosticMessage("jsMsg: String To Read Message -'{0}'", message);

                        // This will handle a reader generated string to read message
                        ProcessStringToReadMessage(message);
                        break;
                    case MessageType.NewSelectionDetected:
                        // Stores the raw selection. The getters trim it when it is read.
                        this._currentSelectedText = eventMsg.Message;
                        SendDiagnosticMessage("jsMsg: Current Selected Text: {0}", this._currentSelectedText);
                        break;
                    default:
                        SendDiagnosticMessage(eventMsg.ToString());
                        break;
                }
            }
            else
            {
                this.SendDiagnosticMessage("JavascriptMessageReceived: {0}", e.Message.ToString());
            }
        }

        #endregion

        /// <summary>
        /// A background task repeatedly calls into the UI thread until the Chrome widget handle is
        /// found. Each failed try pauses 10 ms inside that UI-thread call, and once found the
        /// interceptor is stored in the field.
        /// </summary>
        void SetupChromeWidgetMessageInterceptor()
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    var browser = this._browser;
                    var foundWidget = false;
                    while (!foundWidget)
                    {
                        browser.Invoke(new Action(() =>
                        {
                            IntPtr chromeWidgetHostHandle;
                            if (ChromeWidgetHandleFinder.TryFindHandle(browser, out chromeWidgetHostHandle))
                            {
                                foundWidget = true;
                                _chromeWidgetMessageInterceptor = new ChromeWidgetMessageInterceptor(chromeWidgetHostHandle);
                            }
                            else
                            {
                                Thread.Sleep(10);
                            }
                        }));
                    }
                }
                catch
                {
                    // Errors are likely to occur if browser is disposed during execution
                }
            });
        }
    }
}
