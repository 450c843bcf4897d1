/*
 * Exercises the GarraDor helpers against real files in a TestFolder, real bitmaps and stored trial
 * state. The areas are INI reading and writing, a spool file of unique lines, file copying and
 * deleting, spell check tallies, bitmap rendering, and a trial period with its expiry event. INI
 * values are checked through new KIniFileIO objects, so what is verified is what reached the file.
 * Trial state is tied to a fresh product name and removed in finally blocks.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using GarraDor;
using Xunit;

namespace CSharpTests
{
    public class GarraDorTests
    {
        [Fact]
        public void IniFileWritesReadsReplacesAndDeletesKeys()
        {
            using (var folder = new TestFolder())
            {
                // The file opens with a comment line and two sections; the last check confirms
                // that the comment survives every rewrite.
                string path = folder.File("a.ini", "; settings\n[Speech]\nRate=3\n[Other]\nX=1\n");
                var ini = new KIniFileIO { IniFileName = path };
                // The quotes around Anna are stripped when the value is read back, as the Voice
                // check below expects.
                Assert.True(ini.SetProfileItem("Speech", "Voice", "\"Anna\""));
                Assert.True(ini.SetProfileItem("Speech", "Rate", "5"));
                // Writing to a section that does not exist yet creates it.
                Assert.True(ini.SetProfileItem("New", "Key", "v"));
                var reread = new KIniFileIO { IniFileName = path };
                Assert.Equal("5", reread.GetProfileItem("Speech", "Rate"));
                Assert.Equal("Anna", reread.GetProfileItem("Speech", "Voice"));
                Assert.Equal("v", reread.GetProfileItem("New", "Key"));
                Assert.Equal("1", reread.GetProfileItem("Other", "X"));
                Assert.True(reread.DeleteProfileItem("Speech", "Rate"));
                // A deleted key reads back as null, unlike a key in a KIniFileIO with no file
                // name, which reads as an empty string.
                Assert.Null(new KIniFileIO { IniFileName = path }.GetProfileItem("Speech", "Rate"));
                // Reading a missing key with a default also writes that default into the file, as
                // the fresh reader on the next line shows.
                Assert.Equal("7", reread.GetProfileItemWithDefault("Speech", "Pitch", "7"));
                Assert.Equal("7", new KIniFileIO { IniFileName = path }.GetProfileItem("Speech", "Pitch"));
                Assert.StartsWith("; settings", File.ReadAllText(path));
            }
        }

        [Fact]
        public void IniFileWithARepeatedKeyKeepsItsSettings()
        {
            using (var folder = new TestFolder())
            {
                // Rate appears twice in Speech: the first value, 3, is the one read, and the Other
                // section after it is still found.
                string path = folder.File("a.ini", "[Speech]\nRate=3\nRate=4\n[Other]\nX=1\n");
                var ini = new KIniFileIO { IniFileName = path };
                // X exists, so its stored 1 comes back instead of the default 9, and the file
                // still holds it afterwards.
                Assert.Equal("1", ini.GetProfileItemWithDefault("Other", "X", "9"));
                Assert.Equal("3", ini.GetProfileItem("Speech", "Rate"));
                Assert.Contains("X=1", File.ReadAllText(path));
            }
        }

        [Fact]
        public void IniFileWithoutANameRefusesWrites()
        {
            // Without a file name, writes report false and reads give an empty string.
            var ini = new KIniFileIO();
            Assert.False(ini.SetProfileItem("S", "K", "V"));
            Assert.Equal("", ini.GetProfileItem("S", "K"));
        }

        [Fact]
        public void SpoolFileKeepsEntriesUniqueAndOrdered()
        {
            using (var folder = new TestFolder())
            {
                string path = folder.File("spool.txt");
                var spool = new KSpoolFileManager();
                // Trace: adding a, b and then a again leaves a, b, with the duplicate add still
                // returning true. Moving b to the top gives b, a, and replacing a with c gives b,
                // c.
                Assert.True(spool.AddTextEntryToFile(path, "a"));
                Assert.True(spool.AddTextEntryToFile(path, "b"));
                Assert.True(spool.AddTextEntryToFile(path, "a"));
                Assert.True(spool.MoveEntryToTopOfFile(path, "b"));
                Assert.False(spool.MoveEntryToTopOfFile(path, "missing"));
                Assert.True(spool.ReplaceEntryInFile(path, "a", "c"));
                Assert.Equal(new[] { "b", "c" }, File.ReadAllLines(path));
                Assert.True(spool.DeleteTextEntryFromFile(path, "b"));
                Assert.Equal(new[] { "c" }, File.ReadAllLines(path));
            }
        }

        [Fact]
        public void DirectoryManagerCopiesListsAndDeletes()
        {
            using (var folder = new TestFolder())
            {
                var manager = new KDirectoryManager();
                string source = folder.File("s.txt", "x");
                // d.txt already holds old, so CopyFile overwrites an existing destination.
                Assert.True(manager.CopyFile(source, folder.File("d.txt", "old")));
                Assert.Equal("x", File.ReadAllText(folder.File("d.txt")));
                // A missing source makes CopyFile return false rather than throw.
                Assert.False(manager.CopyFile(folder.File("none.txt"), folder.File("e.txt")));
                // Only s.txt and d.txt exist, so the one-argument folder.File calls above give
                // paths without creating files.
                Assert.Equal(2, manager.GetFiles(folder.Path, "*.txt").Count);
                Assert.True(manager.DeleteFile(source));
                Assert.False(File.Exists(source));
            }
        }

        [Fact]
        public void SpellCheckAccumulatorCountsWordsAndOccurrencesPerPage()
        {
            var spelling = new KSpellCheckAccumulator();
            // Pages of 100 and 50 words give 150 words in all. teh twice and wrod once give 2
            // misspelled words with 3 occurrences. The fourth argument of AddMisspellingOccurrence
            // is the page, as ClearPage(2) shows.
            spelling.AddPage(1, 100);
            spelling.AddPage(2, 50);
            spelling.AddMisspellingOccurrence("teh", 0, 1033, 1, 4);
            spelling.AddMisspellingOccurrence("teh", 0, 1033, 2, 9);
            spelling.AddMisspellingOccurrence("wrod", 0, 1033, 2, 1);
            spelling.GetStats(out int words, out int misspelled, out int occurrences);
            Assert.Equal((150, 2, 3), (words, misspelled, occurrences));
            // teh, seen twice, sorts ahead of wrod, seen once.
            Assert.Equal("teh", spelling.GetMisspelledWordSummariesSortedByFrequencyDescending()[0].Word);
            // Clearing page 2 drops teh's second occurrence and wrod altogether, leaving 1 word
            // with 1 occurrence.
            spelling.ClearPage(2);
            spelling.GetStats(out words, out misspelled, out occurrences);
            Assert.Equal((1, 1), (misspelled, occurrences));
        }

        [Fact]
        public void ThumbnailAndHistoryRendersFillTheirBitmaps()
        {
            var page = new Bitmap(200, 100);
            page.SetResolution(96, 96);
            using (Graphics g = Graphics.FromImage(page)) g.Clear(Color.Red);
            // With aspect ratio off, the red 200 by 100 page is scaled to exactly 40 by 20, and
            // its center pixel stays red.
            Bitmap thumbnail = new KThumbnailMaker { PreserveAspectRatio = false }.GetResizedBitmap(page, 40, 20);
            Assert.Equal(new Size(40, 20), thumbnail.Size);
            Assert.Equal(Color.Red.ToArgb(), thumbnail.GetPixel(20, 10).ToArgb());

            var text = new KTextHistoryRender { ForeColor = Color.Black, BackColor = Color.White };
            Bitmap lines = text.GetNewCleanBitmap(120, 60);
            text.GetHistoryTextRenderedIntoBitmap(ref lines, new List<string> { "hello", "world" });
            // Black text drawn on white leaves some sampled pixels with red below 128.
            Assert.Contains(true, Pixels(lines, c => c.R < 128));

            var history = new Bitmap(120, 60);
            new KImageHistoryRender { BackColor = Color.White }.RenderFull(ref history, new List<Image> { page });
            // A strongly red sample shows that the red page was drawn onto the white history
            // bitmap.
            Assert.Contains(true, Pixels(history, c => c.R > 200 && c.G < 50));
        }

        /// <summary>
        /// Samples every second column and row, giving one test result per sample for
        /// Assert.Contains(true, ...) to search.
        /// </summary>
        static IEnumerable<bool> Pixels(Bitmap bmp, System.Func<Color, bool> test)
        {
            for (int x = 0; x < bmp.Width; x += 2)
                for (int y = 0; y < bmp.Height; y += 2)
                    yield return test(bmp.GetPixel(x, y));
        }

        [Fact]
        public void TimeLockExpiresAfterTheTrialDays()
        {
            // A product name with a new GUID keeps each run's trial state apart, and the finally
            // block removes it again.
            var timeLock = new KTimeLock { Product = "GarraDor test " + System.Guid.NewGuid(), DaysInTrialPeriod = 30 };
            try
            {
                Assert.True(timeLock.IsDemoVersion);
                // Ten days into a 30-day trial leaves at most 20 days, 28800 minutes; the checked
                // range runs from 19 days, 27360 minutes, up to that.
                timeLock.SetFirstRuntimeToNDaysBeforeToday(10);
                timeLock.SetLastRunTime();
                Assert.False(timeLock.IsTrialPeriodExpired());
                Assert.InRange(timeLock.MinutesLeftInTrialPeriod, 19 * 24 * 60, 20 * 24 * 60);
                // 31 days is past the 30-day trial.
                timeLock.SetFirstRuntimeToNDaysBeforeToday(31);
                Assert.True(timeLock.IsTrialPeriodExpired());
                // A last run time two days ahead of now counts as a clock turned back, and then no
                // trial minutes are left.
                timeLock.SetLastRunTimeToValue(System.DateTime.Now.AddDays(2));
                Assert.True(timeLock.IsClockTurnedBack());
                Assert.Equal(0, timeLock.MinutesLeftInTrialPeriod);
            }
            finally { timeLock.CleanDemoVersionRegistryStuff(); }
        }

        [Fact]
        public void TimeLockControlRaisesDemoExpiredOnlyPastTheTrialAndThenStops()
        {
            using (var control = new KTimeLockControl { Product = "GarraDor test " + System.Guid.NewGuid(), DaysInTrialPeriod = 30 })
            {
                int expired = 0;
                control.OnDemoExpired += (s, e) => expired++;
                try
                {
                    // 29 days is inside the 30-day trial, so the check raises nothing and the
                    // timer keeps running. At 31 days the check raises OnDemoExpired once and
                    // stops the timer.
                    control.Timelock.SetFirstRuntimeToNDaysBeforeToday(29);
                    control.Start();
                    control.CheckDemoExpirationStatus();
                    Assert.Equal(0, expired);
                    Assert.True(control.IsTimerRunning);
                    control.Timelock.SetFirstRuntimeToNDaysBeforeToday(31);
                    control.CheckDemoExpirationStatus();
                    Assert.Equal(1, expired);
                    Assert.False(control.IsTimerRunning);
                }
                finally { control.Timelock.CleanDemoVersionRegistryStuff(); }
            }
        }
    }
}
