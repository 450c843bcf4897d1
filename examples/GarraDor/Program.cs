/*
 * Sets up a scratch folder in the temp directory, then drives each GarraDor class in turn and
 * prints what it reports. The INI and spool steps share that folder, and the text renderer's
 * bitmap is handed on to the image history renderer.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using GarraDor;

// One short run over GarraDor's classes in a scratch folder.
class Program
{
    static void Main()
    {
        string dir = Path.Combine(Path.GetTempPath(), "garradoor-example");
        var directories = new KDirectoryManager();
        directories.DeleteDirectory(dir);
        // CreateDirectory comes after DeleteDirectory, so the folder exists for the steps below
        // whatever the delete call leaves.
        Directory.CreateDirectory(dir);

        var ini = new KIniFileIO { IniFileName = Path.Combine(dir, "settings.ini") };
        ini.SetProfileItem("Speech", "Rate", "5");
        // The read goes through a second instance that is given only the file name, not through
        // the instance that did the write.
        Console.WriteLine("INI Speech/Rate = " + new KIniFileIO { IniFileName = ini.IniFileName }.GetProfileItem("Speech", "Rate"));

        string spool = Path.Combine(dir, "recent.txt");
        var spooler = new KSpoolFileManager();
        spooler.AddTextEntryToFile(spool, "first.doc");
        spooler.AddTextEntryToFile(spool, "second.doc");
        // Both entries are added before the move, and ReadAllLines then prints the file's lines in
        // their final order.
        spooler.MoveEntryToTopOfFile(spool, "second.doc");
        Console.WriteLine("Spool file: " + string.Join(", ", File.ReadAllLines(spool)));
        // The "*.*" pattern asks for files of any name and extension.
        Console.WriteLine("Files in folder: " + directories.GetFiles(dir, "*.*").Count);

        var page = new Bitmap(200, 100);
        page.SetResolution(96, 96);
        using (var thumbnail = new KThumbnailMaker().GetResizedBitmap(page, 50, 50))
            Console.WriteLine("Thumbnail: {0}x{1}", thumbnail.Width, thumbnail.Height);

        var spelling = new KSpellCheckAccumulator();
        spelling.AddPage(1, 100);
        spelling.AddMisspellingOccurrence("teh", 0, 1033, 1, 4);
        // The two calls repeat the word and differ only in their last argument, so GetStats can
        // report occurrences separately from distinct misspellings.
        spelling.AddMisspellingOccurrence("teh", 0, 1033, 1, 40);
        spelling.GetStats(out int words, out int misspelled, out int occurrences);
        Console.WriteLine("Spell check: {0} words, {1} misspelled, {2} occurrences", words, misspelled, occurrences);

        var text = new KTextHistoryRender();
        Bitmap textImage = text.GetNewCleanBitmap(200, 100);
        // textImage is passed by ref, so the method may replace the variable's bitmap, and
        // whatever the variable then holds is what goes into the image list.
        text.GetHistoryTextRenderedIntoBitmap(ref textImage, new List<string> { "one", "two" });
        var images = new KImageHistoryRender();
        var history = new Bitmap(200, 100);
        images.RenderFull(ref history, new List<Image> { textImage });
        Console.WriteLine("History rendered: {0}x{1}", history.Width, history.Height);

        var timeLock = new KTimeLock { Product = "GarraDor example", DaysInTrialPeriod = 30 };
        // The first-run call comes before all three queries printed below.
        timeLock.SetFirstRunTimeIfUnset();
        Console.WriteLine("Trial: started {0}, expired {1}, minutes left {2}", timeLock.IsTrialPeriodStarted(), timeLock.IsTrialPeriodExpired(), timeLock.MinutesLeftInTrialPeriod);
    }
}
