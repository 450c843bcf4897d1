/*
 * Tests a reader control hosted in a real WinForms form with an embedded Chromium browser, plus
 * the control's text and colour helpers. The nested Reader fixture sends Console output to a
 * synchronized writer, builds the control, shows the form, prepares the control and loads a book.
 * It then pumps window messages until a "Loading book" diagnostic appears. Each test posts page
 * messages through the browser or calls the control, then reads the console lines tagged "[page]"
 * or "[voice]" with Taken. Taken empties the buffer, so each assertion sees only the output since
 * the previous call.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CefSharp.WinForms;
using KePubReaderControl;
using Xunit;

namespace CSharpTests
{
    public class KePubReaderControlTests
    {
        /// <summary>A reader on a shown form with a book loaded; what the page and voice get is captured.</summary>
        sealed class Reader : IDisposable
        {
            /// <summary>
            /// Root folder handed to the control; the first test finds the book's copy under its
            /// reader/books subfolder.
            /// </summary>
            public readonly TestFolder Folder = new TestFolder();
            public readonly Form Form = new Form();
            public readonly ReaderControl Control;
            public readonly StringWriter Output = new StringWriter();
            public readonly TextWriter Writer;
            public readonly System.Collections.Generic.List<string> Diagnostics = new System.Collections.Generic.List<string>();
            public readonly ChromiumWebBrowser Page;
            /// <summary>
            /// Counts ReadingStopped events so tests can assert exactly how many were reported,
            /// including zero.
            /// </summary>
            public int ReadingStopped;
            /// <summary>
            /// Stays true once any diagnostic is raised from a thread other than the form's,
            /// because of the |= in the handler below.
            /// </summary>
            public bool OffUiThread;
            /// <summary>
            /// Captured before the constructor redirects Console, so Dispose can put the original
            /// writer back.
            /// </summary>
            readonly TextWriter _console = Console.Out;

            public Reader(ReadingMode mode = ReadingMode.CONTINUOUS, bool loadBook = true)
            {
                // Wrapped with TextWriter.Synchronized because output may be written from threads
                // other than the test's; Taken locks this same writer while it reads and clears
                // the buffer.
                Console.SetOut(Writer = TextWriter.Synchronized(Output));
                // Diagnostics are switched on because the constructor's wait loop and several
                // assertions look for specific diagnostic texts.
                Control = new ReaderControl(Folder.Path, ReadingUnit.SENTENCE, mode) { DiagnosticMessagesEnabled = true, ReadingRef = new TTSLib.RefereedVoice(), InsertMarks = new AxTTSLib.AxInsertMarks() };
                Control.DiagnosticMessage += (s, e) => { Diagnostics.Add(e.Message); OffUiThread |= Form.InvokeRequired; };
                Control.ReadingStopped += (s, e) => ReadingStopped++;
                Form.Controls.Add(Control);
                Form.Show();
                // PrepareForUse runs after the form is shown and before LoadBook; with loadBook
                // false the fixture stops here and Page stays null.
                Control.PrepareForUse();
                if (!loadBook)
                    return;
                Control.LoadBook(Folder.File("book.epub", "pages"));
                // The search for the browser runs after LoadBook. The wait loop that follows gives
                // up after 500 pumps without failing, so a book that never loads shows up as a
                // failed assertion in the test.
                Page = Find(Control);
                // The book loads once the page has, while messages are pumped.
                for (int i = 0; i < 500 && !Diagnostics.Any(d => d.StartsWith("Loading book")); i++)
                    Application.DoEvents();
            }

            /// <summary>
            /// Depth-first search that returns the control itself if it is a ChromiumWebBrowser,
            /// otherwise the first one found among its descendants, or null when there is none.
            /// </summary>
            static ChromiumWebBrowser Find(Control control) =>
                control as ChromiumWebBrowser ?? control.Controls.Cast<Control>().Select(Find).FirstOrDefault(c => c != null);

            public string Taken()
            {
                // Pumps messages first, so work queued to the UI thread can write its output
                // before the buffer is read.
                Application.DoEvents();
                lock (Writer)
                {
                    string text = Output.ToString();
                    Output.GetStringBuilder().Clear();
                    return text;
                }
            }

            public void Dispose()
            {
                // The console is restored first, then the form (which disposes the control), then
                // the temporary folder.
                Console.SetOut(_console);
                Form.Dispose();
                Folder.Dispose();
            }
        }

        [Fact]
        public void LoadingABookCopiesItBesideTheViewerAndPointsThePageAtIt()
        {
            using (var r = new Reader())
            {
                // Single also proves exactly one copy was made; the name is "book_" followed by
                // eleven digits.
                string copy = Directory.GetFiles(Path.Combine(r.Folder.Path, "reader", "books")).Single();
                Assert.Matches(@"book_\d{11}\.epub$", copy);
                Assert.Contains("[page] setBooksURL(\"books/" + Path.GetFileName(copy) + "\");", r.Taken());
                Assert.Contains("MainFrame finished loading.", r.Diagnostics);
            }
        }

        [Fact]
        public void PageMessagesSetUpReadingSpeakAndTrackTheSelection()
        {
            using (var r = new Reader())
            {
                // Discards the output produced while loading, so the next assertion sees only what
                // answers LoadingComplete.
                r.Taken();
                r.Page.PostMessage("{\"MsgType\":\"LoadingComplete\"}");
                // The reading parameters carry the unit and mode that were given to the
                // constructor (SENTENCE, CONTINUOUS).
                Assert.Contains("[page] setReadingParams('Heather - US English', 2, ReadingUnit.SENTENCE, ReadingMode.CONTINUOUS, 1);", r.Taken());

                string magnified = null;
                r.Control.MagnifyReadWord += (s, e) => magnified = e.ReadWord;
                // Message holds a second JSON object as an escaped string. The double space in
                // "Hello  big world" reaches the voice as a single space, and the first word's
                // bounds are inclusive: 0..4 for "Hello".
                r.Page.PostMessage("{\"MsgType\":\"StringToRead\",\"Message\":\"{\\\"StringToSendToTTS\\\":\\\"Hello  big world\\\"}\"}");
                string spoken = r.Taken();
                Assert.Contains("[voice] Hello big world", spoken);
                Assert.Contains("[page] reader.onWordStart(0, 4);", spoken);
                Assert.Equal("Hello", magnified);
                // Bookmark 1 moves the magnified word from "Hello" to the next word, "big".
                r.Control.BookmarkEvent(1);
                Assert.Equal("big", magnified);

                // Surrounding spaces are ignored and only the first word of the selection is
                // returned.
                r.Page.PostMessage("{\"MsgType\":\"NewSelectionDetected\",\"Message\":\"  some words \"}");
                Assert.Equal("some", r.Control.GetCurrentlySelectedWord());
                r.Page.PostMessage("{\"MsgType\":\"ReadingStopped\"}");
                Assert.Contains("HandleReadingStoppedMessage", r.Diagnostics);
                // Text that is not a message JSON is still reported, with the raw text in the
                // diagnostic.
                r.Page.PostMessage("not a message");
                Assert.Contains("JavascriptMessageReceived: not a message", r.Diagnostics);
            }
        }

        [Fact]
        public void ControlsSendTheirScriptsToThePage()
        {
            using (var r = new Reader())
            {
                bool stopped = false;
                r.Control.ReadingStopped += (s, e) => stopped = true;
                r.Taken();
                // Changing mode and then unit sends parameters that carry both new values, and
                // raises ReadingStopped.
                r.Control.UpdateReadingMode(ReadingMode.SELF_PACED);
                r.Control.UpdateReadingUnit(ReadingUnit.WORD);
                Assert.Contains("setReadingParams('Heather - US English', 2, ReadingUnit.WORD, ReadingMode.SELF_PACED, 1);", r.Taken());
                Assert.True(stopped);
                r.Control.UpdateHighlightColors(0x0000FF, 0xFF0000);
                Assert.Contains("[page] changeDualHighlightColor('#0000FF', '#FF0000');", r.Taken());
                r.Control.NextPage();
                r.Control.FastFoward();
                // Reads the buffer without clearing it, so the Taken below still sees goNextPage
                // along with the fast-forward, which uses the current unit, WORD.
                Assert.Contains("[page] goNextPage();", r.Output.ToString());
                Assert.Contains("[page] reader.fastForward(ReadingUnit.WORD);", r.Taken());
            }
        }

        [Fact]
        public void FontSizeStaysInItsRange()
        {
            using (var r = new Reader())
            {
                r.Taken();
                // 20 and 501 both lie outside the accepted range, so neither sends a script, while
                // 30 is accepted.
                r.Control.SetFontSize(20);
                r.Control.SetFontSize(501);
                Assert.DoesNotContain("setFontSize", r.Taken());
                r.Control.SetFontSize(30);
                // Each step changes the size by 5: 30 becomes 35.
                r.Control.IncreaseFontSize();
                Assert.Contains("[page] setFontSize(\"35%\");", r.Taken());
                // Seven decreases from 35 give 30, 25, 20, 15, 10, 5, and a seventh step that
                // sends nothing; stepping goes below the 20 that SetFontSize refused, but never
                // sends 0%.
                for (int i = 0; i < 7; i++) r.Control.DecreaseFontSize();
                string sent = r.Taken();
                Assert.Contains("setFontSize(\"5%\");", sent);
                Assert.DoesNotContain("setFontSize(\"0%\");", sent);
                // At the bottom, the next increase sends 5% again.
                r.Control.IncreaseFontSize();
                Assert.Contains("setFontSize(\"5%\");", r.Taken());
            }
        }

        /// <summary>
        /// Builds a StringToRead page message whose IsLastTextOnPage flag is set by the argument.
        /// </summary>
        static string StringToRead(bool last) => "{\"MsgType\":\"StringToRead\",\"Message\":\"{\\\"IsLastTextOnPage\\\":" + (last ? "true" : "false") + ",\\\"StringToSendToTTS\\\":\\\"Once upon a time.\\\"}\"}";

        [Fact]
        public void WhenSpeechEndsReadingGoesOnOnThePageOrTurnsIt()
        {
            using (var r = new Reader())
            {
                // Text that is not the last on its page: when speech ends, reading carries on with
                // the same page.
                r.Page.PostMessage(StringToRead(false));
                r.Taken();
                r.Control.SpeechStoppedEvent();
                Assert.Contains("[page] continueReadingTextOnSamepage();", r.Taken());

                // The last text on a page: reading pauses, the page turns, and reading starts over
                // there (after the page has answered, on the UI thread) with no stop reported.
                r.Page.PostMessage(StringToRead(true));
                r.Taken();
                r.Control.SpeechStoppedEvent();
                string sent = r.Taken();
                // The start-reading script arrives later, so the output is polled up to 50 times,
                // 100 ms apart.
                for (int i = 0; i < 50 && !sent.Contains("calculateAndStartReading"); i++, Thread.Sleep(100))
                    sent += r.Taken();
                int paused = sent.IndexOf("[page] pauseReading();"), turned = sent.IndexOf("[page] goNextPage();");
                // IndexOf gives -1 for a missing script, which fails the ordering check, so all
                // three must be present and in order.
                Assert.True(paused >= 0 && paused < turned && turned < sent.IndexOf("[page] calculateAndStartReading();"), sent);
                Assert.Equal(0, r.ReadingStopped);
                Assert.False(r.OffUiThread);
            }
        }

        [Theory]
        [InlineData(ReadingMode.SELF_PACED, false)]
        [InlineData(ReadingMode.CONTINUOUS, true)]
        public void ReadingEndedOnTheLastTextOfAPageIsReported(ReadingMode mode, bool byTheUser)
        {
            // Self-paced speech ending on the last text of a page, and a user stop in continuous
            // mode, are each reported exactly once.
            using (var r = new Reader(mode))
            {
                r.Page.PostMessage(StringToRead(true));
                if (byTheUser)
                    r.Control.StopReading();
                else
                    r.Control.SpeechStoppedEvent();
                r.Taken();
                Assert.Equal(1, r.ReadingStopped);
            }
        }

        [Fact]
        public void ControlsUsedBeforeABookHasLoadedReachNoPage()
        {
            using (var r = new Reader(loadBook: false))
            {
                // With no book loaded, none of the three calls reaches the page, yet each of them
                // raises ReadingStopped, hence the count of 3.
                r.Control.StopReading();
                r.Control.NextPage();
                r.Control.SetFontSize(150);
                Assert.DoesNotContain("[page]", r.Taken());
                Assert.Equal(3, r.ReadingStopped);
            }
        }

        [Fact]
        public void ChaptersComeFromThePageAndASingleOneHoldsAllTheText()
        {
            using (var r = new Reader())
            {
                // Before the page has been given an answer, the result is empty.
                Assert.Empty(r.Control.GetAllTextByChapter());
                r.Page.SetScriptResult("getAllTextByChapter();", "[{\"title\":\" One \",\"text\":\"First.\"},{\"title\":\"\",\"text\":\"Second.\"},{\"title\":\"Empty\",\"text\":\"  \"}]");
                var chapters = r.Control.GetAllTextByChapter();
                // Titles are trimmed, an empty title becomes "Chapter" plus its position (2), and
                // a chapter whose text is only spaces is dropped.
                Assert.Equal(new[] { "One", "Chapter 2" }, chapters.Select(c => c.Title));
                Assert.Equal("Second.", chapters[1].Text);

                // When the page yields a single chapter, the whole text from getAllText replaces
                // it under the title "All Text".
                r.Page.SetScriptResult("getAllTextByChapter();", "[{\"title\":\"Only\",\"text\":\"Part of it.\"}]");
                r.Page.SetScriptResult("getAllText();", "The whole book.");
                var single = r.Control.GetAllTextByChapter().Single();
                Assert.Equal(("All Text", "The whole book."), (single.Title, single.Text));
            }
        }

        [Theory]
        [InlineData("  ab cd", 0, true, 2, 3, 4)]
        [InlineData("ab\ncd", 2, true, 3, 4, 5)]
        [InlineData("ab   ", 2, false, -1, -1, 5)]
        [InlineData("ab", 5, false, -1, -1, 5)]
        public void NextWordGivesInclusiveBounds(string text, int start, bool found, int wordStart, int wordEnd, int next)
        {
            Assert.Equal(found, Utilities.GetNextWord(text, start, out int s, out int e, out int n));
            Assert.Equal((wordStart, wordEnd, next), (s, e, n));
        }

        [Theory]
        [InlineData("one two", 5, 4)]
        [InlineData("one two", 3, 4)]
        [InlineData("one two   ", 9, 4)]
        [InlineData("   ", 1, -1)]
        [InlineData("one\n\ntwo", 3, 5)]
        public void WordStartFindsTheWordAtOrAfterAnIndex(string text, int index, int expected)
        {
            Assert.Equal(expected, Utilities.GetWordStart(text, index));
        }

        [Fact]
        public void ColoursAndDescriptionsTranslate()
        {
            // The byte order is reversed: 0x563412 gives bytes 12, 34, 56 in that order, so
            // "123456".
            Assert.Equal("FF0000", Utilities.TranslateColorValueToRGB(0x0000FF));
            Assert.Equal("123456", Utilities.TranslateColorValueToRGB(0x563412));
            Assert.Equal("ReadingUnit.PARAGRAPH", ReadingUnit.PARAGRAPH.GetDescription());
            // ReadingUnit values carry a prefixed description, while WORD_BY_WORD gives back its
            // own name; the extension form and the static form are both exercised.
            Assert.Equal("WORD_BY_WORD", EnumEx.GetDescription(ReadingMode.WORD_BY_WORD));
        }
    }
}
