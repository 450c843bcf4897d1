using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CefSharp.WinForms;
using KePubReaderControl;

// Hosts ReaderControl on a form, loads a book and plays the reader page's messages through the
// stand-in browser, then asks for the book's chapters (the page's answer set beforehand); the
// scripts the control sends back are printed as "[page] ...", speech as "[voice] ...", and the
// control's diagnostics as "diag: ...".
class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        string root = Path.Combine(Path.GetTempPath(), "kepub-example");
        string book = Path.Combine(root, "sample.epub");
        Directory.CreateDirectory(root);
        File.WriteAllText(book, "a book");

        var form = new Form { Width = 600, Height = 400 };
        var reader = new ReaderControl(root, ReadingUnit.SENTENCE, ReadingMode.CONTINUOUS, "FFFF00", "00FFFF")
        {
            Dock = DockStyle.Fill,
            DiagnosticMessagesEnabled = true,
            ReadingRef = new TTSLib.RefereedVoice(),
            InsertMarks = new AxTTSLib.AxInsertMarks()
        };
        bool loaded = false;
        reader.DiagnosticMessage += (s, e) => { Console.WriteLine("diag: " + e.Message); loaded |= e.Message.StartsWith("Loading book"); };
        reader.MagnifyReadWord += (s, e) => Console.WriteLine("magnify: " + e.ReadWord);
        form.Controls.Add(reader);
        form.Show();

        reader.PrepareForUse();
        reader.LoadBook(book);
        // The book loads once the page has, while messages are pumped.
        while (!loaded)
            Application.DoEvents();
        var page = Descendants(reader).OfType<ChromiumWebBrowser>().First();
        page.PostMessage("{\"MsgType\":\"LoadingComplete\"}");
        page.PostMessage("{\"MsgType\":\"StringToRead\",\"Message\":\"{\\\"IsLastTextOnPage\\\":false,\\\"StringToSendToTTS\\\":\\\"Once upon a time.\\\"}\"}");
        reader.BookmarkEvent(1);
        page.PostMessage("{\"MsgType\":\"NewSelectionDetected\",\"Message\":\"upon a time\"}");
        Console.WriteLine("selected word: " + reader.GetCurrentlySelectedWord());
        page.PostMessage("{\"MsgType\":\"ReadingStopped\"}");
        reader.UpdateReadingMode(ReadingMode.SELF_PACED);
        reader.UpdateReadingUnit(ReadingUnit.WORD);
        reader.SetFontSize(150);
        reader.UpdateHighlightColors(0x0000FF, 0x00FF00);
        reader.NextPage();
        reader.PreviousPage();
        // The page's answer for the book's chapters, played as the page would give it.
        page.SetScriptResult("getAllTextByChapter();", "[{\"title\":\"The Start\",\"text\":\"Once upon a time there was a reader.\"},{\"title\":\"The End\",\"text\":\"And the reader read on to the last page.\"}]");
        foreach (ChapterData chapter in reader.GetAllTextByChapter())
            Console.WriteLine("chapter: {0}: {1}...", chapter.Title, chapter.Text.Substring(0, Math.Min(20, chapter.Text.Length)));
        Application.DoEvents();
        form.Close();
        ReaderControl.ShutdownCef();
    }

    static System.Collections.Generic.IEnumerable<Control> Descendants(Control control) =>
        control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
}
