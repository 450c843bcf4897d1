/*
 * Runs the WordPredictionMapPatcher program's private static Main through reflection, with four
 * paths: a word frequency update, its target, a phonetic map update and its target. The tests
 * check that a newer update is merged into its target and a backup is left beside it, and that
 * running the same update again adds nothing. They also check that older or unreadable updates
 * leave the targets untouched, and that a malformed target throws before any file is written.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace CSharpTests
{
    public class WordPredictionMapPatcherTests
    {
        static void Run(params string[] args)
        {
            // Main is non-public, so it is found with NonPublic and Static. Invoke wraps whatever
            // Main throws in a TargetInvocationException, which is unwrapped so Assert.Throws sees
            // the real type.
            var main = Assembly.Load("WordPredictionMapPatcher").GetType("WordPredictionMapPatcher.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            try { main.Invoke(null, new object[] { args }); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        [Fact]
        public void MergesNewerUpdatesIntoTheTargetsAndKeepsBackups()
        {
            using (var folder = new TestFolder())
            {
                // Relative names with a folder, as a user types them: the backups go beside the targets.
                string maps = Directory.CreateDirectory(folder.File("maps")).FullName, current = Environment.CurrentDirectory;
                // Version 2 update against a version 1 target: yak and zebra are expected to
                // arrive with count 1 whatever the update says, apple 3 and the target's pair are
                // kept, and the update's pair x y is not added.
                File.WriteAllText(Path.Combine(maps, "u.txt"), "[VERSION]\n2\n[SINGLE WORDS]\nzebra apple\nyak\t4\n[WORD PAIRS]\nx\ty\t1\n");
                File.WriteAllText(Path.Combine(maps, "t.txt"), "[VERSION]\n1\n[SINGLE WORDS]\napple\t3\n[WORD PAIRS]\nthe\tapple\t2\n");
                File.WriteAllText(Path.Combine(maps, "pu.txt"), "PhoneticMap file version 2\nf\tph\n");
                File.WriteAllText(Path.Combine(maps, "pt.txt"), "PhoneticMap file version 1\n");
                // The current directory is process-wide, so it is pointed at the scratch folder
                // for the relative paths and restored in finally.
                Environment.CurrentDirectory = folder.Path;
                try
                {
                    Run("maps/u.txt", "maps/t.txt", "maps/pu.txt", "maps/pt.txt");
                    Assert.Equal(new[] { "[VERSION]", "2", "[SINGLE WORDS]", "apple\t3", "yak\t1", "zebra\t1", "[WORD PAIRS]", "the\tapple\t2" }, File.ReadAllLines("maps/t.txt"));
                    Assert.Equal(File.ReadAllText("maps/pu.txt"), File.ReadAllText("maps/pt.txt"));
                    // Six files: the four inputs plus one backup for each target.
                    Assert.Equal(6, Directory.GetFiles(maps).Length);

                    // The same update again changes nothing and takes no new backup.
                    Run("maps/u.txt", "maps/t.txt", "maps/pu.txt", "maps/pt.txt");
                    Assert.Equal(6, Directory.GetFiles(maps).Length);
                }
                finally { Environment.CurrentDirectory = current; }
            }
        }

        [Fact]
        public void OlderOrUnreadableUpdatesLeaveTargetsAlone()
        {
            using (var folder = new TestFolder())
            {
                string targetText = "[VERSION]\n5\n[SINGLE WORDS]\napple\t3\n";
                string target = folder.File("t.txt", targetText);
                string phoneticTarget = folder.File("pt.txt", "PhoneticMap file version 3\n");
                Run(folder.File("u.txt", "[VERSION]\n4\n[SINGLE WORDS]\nzebra\n"), target, folder.File("pu.txt", "no header\n"), phoneticTarget);
                Assert.Equal(targetText, File.ReadAllText(target));
                Assert.Equal("PhoneticMap file version 3\n", File.ReadAllText(phoneticTarget));
                // Four files remain, so neither target was backed up.
                Assert.Equal(4, Directory.GetFiles(folder.Path).Length);
            }
        }

        [Fact]
        public void MalformedTargetStopsBeforeAnyWrite()
        {
            using (var folder = new TestFolder())
            {
                string target = folder.File("t.txt", "[SINGLE WORDS]\napple 3\n");
                // The target has no [VERSION] section, and the phonetic arguments name no file;
                // Main is expected to throw ArgumentException.
                Assert.Throws<ArgumentException>(() => Run(folder.File("u.txt", "[SINGLE WORDS]\nzebra\n"), target, "none", "none"));
                // Only the two written files remain, so no backup was taken before the failure.
                Assert.Equal(2, Directory.GetFiles(folder.Path).Length);
            }
        }
    }
}
