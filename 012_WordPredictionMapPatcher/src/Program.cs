/*
 * Patches two pairs of files named on the command line: a word prediction map, into which new
 * words are merged, and a phonetic map, which is replaced whole when the update is newer. Main
 * checks for four arguments, then runs the word map update and then the phonetic update, each of
 * which sets itself up separately. For the word map, LoadSectionData parses the target into a
 * sorted word-to-count dictionary, a list of word-pair lines and a version number.
 * UpdateSingleWordSection then adds the update's unseen words, and WriteUpdatedMap rewrites the
 * file. Both paths copy the target to a timestamped backup in its own directory before changing
 * it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace WordPredictionMapPatcher
{
    internal class Program
    {
        /// <summary>
        /// Tracks which section the line readers are in; lines before the first section header are
        /// read in NotSet mode and ignored.
        /// </summary>
        private enum ProcessingMode
        {
            NotSet,
            SingleWords,
            WordPairs,
            Version
        }

        /// <summary>
        /// Section header lines must match these strings exactly, with no surrounding whitespace,
        /// to switch the reader's mode.
        /// </summary>
        private const string SINGLE_WORD_SECTION_ID = "[SINGLE WORDS]";
        private const string WORD_PAIRS_SECTION_ID = "[WORD PAIRS]";
        private const string VERSION_SECTION_ID = "[VERSION]";
        /// <summary>
        /// Only the first line of a phonetic map is checked for this prefix, followed by an integer
        /// version.
        /// </summary>
        private const string PHONETIC_FILE_VERSION_HEADER = "PhoneticMap file version";

        private static void Main(string[] args)
        {
            Salutation();

            // A failed setup check for the word map does not stop the phonetic update, which runs
            // its own checks.
            if (ValidateCommandLineArgs(args))
            {
                UpdateWordMap(args);
                UpdatePhoneticMap(args);
            }
        }
        #region Single Word Map Updating
        private static void UpdateWordMap(string[] args)
        {
            string updateMapName = string.Empty;
            string backupMapName = string.Empty;
            string targetMapName = string.Empty;

            // Proceeds only when both files exist; the out values stay empty otherwise.
            if (SetupWordMapUpdate(args, out updateMapName, out targetMapName, out backupMapName))
            {
                Console.WriteLine("Updating map file {0} from {1} ... ", targetMapName, updateMapName);
                MergeMapFiles(updateMapName, targetMapName, backupMapName);
            }
        }

		#endregion
		#region Phonetic Map Updating
		private static void UpdatePhoneticMap(string[] args)
		{
			string updateMapName = string.Empty;
			string backupMapName = string.Empty;
			string targetMapName = string.Empty;

			if (SetupPhoneticMapUpdate(args, out updateMapName, out targetMapName, out backupMapName))
			{
				Console.Write(string.Format("Updating phonetic map file {0} : ", targetMapName));
				// A missing file or a bad header yields -1, so a valid update always beats an
				// unreadable target, and an unreadable update never triggers a copy.
				int targetPhoneticFileVersion = FindPhoneticFileVersion(targetMapName);
				int updatePhoneticFileVersion = FindPhoneticFileVersion(updateMapName);
				// For example, target 3 and update 4 copies; target 4 and update 4 prints "No
				// update required."
				if (updatePhoneticFileVersion > targetPhoneticFileVersion)
				{
					Console.WriteLine(string.Format("Updating from version {0} to {1}", targetPhoneticFileVersion, updatePhoneticFileVersion));
					// The backup must be taken before the overwriting copy, since the target's old
					// content is lost once File.Copy runs.
					CreateBackup(targetMapName, backupMapName);
					File.Copy(updateMapName, targetMapName, true);
				}
				else
				{
					Console.WriteLine("No update required.");
				}
			}
		}

		private static int FindPhoneticFileVersion(string filename)
		{
			// The -1 stays as the result whenever the file is missing or its header cannot be
			// parsed.
			int version = -1;
			if (string.IsNullOrEmpty(filename))
			{
				throw new ArgumentException("The provided filename cannot be empty.");
			}

			if (!File.Exists(filename))
			{
				Console.WriteLine(string.Format("The specified phonetic map file {0} does not exist.", filename));
				return version;
			}

			using (var fs = File.OpenRead(filename))
			{
				using (var sr = new StreamReader(fs))
				{
					var versionLine = sr.ReadLine();
					// For a first line like "PhoneticMap file version 7", removing the prefix and
					// trimming leaves "7", which parses to 7; a first line without the prefix, or
					// with a non-numeric rest, falls through to the message.
					if (versionLine != null && versionLine.StartsWith(PHONETIC_FILE_VERSION_HEADER) && int.TryParse(versionLine.Replace(PHONETIC_FILE_VERSION_HEADER, string.Empty).Trim(), out version))
					{
						return version;
					}
					else
					{
						Console.WriteLine("Invalid phonetic map file version header found.");
					}
				}
			}

			return version;
		}
		#endregion
		#region Shared Methods
		/// <summary>
		/// Runs load, merge, backup and rewrite in that order, and leaves the target untouched when
		/// the merge reports nothing to do.
		/// </summary>
		private static void MergeMapFiles(string updateMapFileName, string targetMapFileName, string backupMapFileName)
		{
			int targetFileVersion = 0;
			var singleWordSection = new SortedDictionary<string, int>();
			var wordPairsSection = new List<string>();
            int duplicateWordCount = 0;

            // Existing words keep their stored counts; only the single-word section is merged
            // later, and word pairs are written back unchanged.
            LoadSectionData(targetMapFileName, ref singleWordSection, ref wordPairsSection, ref targetFileVersion);
			Console.WriteLine("Sections loaded : Single Word Count {0}, Word Pairs Count {1}", singleWordSection.Keys.Count, wordPairsSection.Count);

			if (UpdateSingleWordSection(updateMapFileName, ref singleWordSection, ref targetFileVersion, ref duplicateWordCount))
			{
				Console.WriteLine("After update merge : Single Word Count {0}, Duplicate Word Count {1}", singleWordSection.Keys.Count, duplicateWordCount);
				// The backup is only made once an update is known to be needed, so no-op runs
				// leave no backup files.
				CreateBackup(targetMapFileName, backupMapFileName);
				WriteUpdatedMap(targetMapFileName, ref singleWordSection, ref wordPairsSection, ref targetFileVersion);
				Console.WriteLine("Update complete.");
			}
			else
			{
				Console.WriteLine("No update required.");
			}
		}

		/// <summary>
		/// Rebuilds the whole file: an optional version section, then the single words as sorted
		/// "word&lt;TAB&gt;count" lines, then the word-pair lines in their original order.
		/// </summary>
		private static void WriteUpdatedMap(string targetMapFileName, ref SortedDictionary<string, int> singleWordSection, ref List<string> wordPairsSection, ref int fileVersion)
		{
			// An empty word section leaves the existing file in place rather than replacing it
			// with headers only.
			if (singleWordSection.Count == 0) { return; }

			//Delete the target map file. We will re-create this completely.
			File.Delete(targetMapFileName);
			using (var fs = File.OpenWrite(targetMapFileName))
			{
				using (var fw = new StreamWriter(fs))
				{
					//Set the map file version.
					if (fileVersion > 0)
					{
						// A version of 0, meaning none was found or parsed, is omitted, so the
						// rewritten file again loads as version 0.
						fw.WriteLine(VERSION_SECTION_ID);
						fw.WriteLine(fileVersion);
					}

					// Single Word Section Processing.
					// Insert the single word section identifier.
					fw.WriteLine(SINGLE_WORD_SECTION_ID);
					foreach (string key in singleWordSection.Keys)
					{
						fw.WriteLine(string.Format("{0}\t{1}", key, singleWordSection[key]));
					}

					// Word Pairs Section Processing.
					// Insert the word pairs section identifier.
					fw.WriteLine(WORD_PAIRS_SECTION_ID);
					foreach (string wordPair in wordPairsSection)
					{
						fw.WriteLine(wordPair);
					}
				}
			}
		}

		/// <summary>
		/// Returns true only when words were merged, after which targetFileVersion holds the
		/// update's version.
		/// </summary>
		private static bool UpdateSingleWordSection(string updateMapFileName, ref SortedDictionary<string, int> singleWordSection, ref int targetFileVersion, ref int duplicateWordCount)
		{
			// An empty target, including one with no single-word section, is never merged into.
			if (singleWordSection.Count == 0) { return false; }
			int updateFileVersion = 0;
			List<string> words = new List<string>();

			LoadUpdateData(updateMapFileName, ref words, ref updateFileVersion);
			// Target version 0 means unversioned and always accepts the update; otherwise the
			// update must be strictly newer, so target 5 and update 5 returns false.
			if (targetFileVersion != 0 && targetFileVersion >= updateFileVersion)
			{
				return false;
			}

			Console.WriteLine("Updating current word prediction file version {0} to version {1}", targetFileVersion, updateFileVersion);
			foreach (string line in words)
			{
				// Each update line may hold several space-separated words; empty pieces from
				// repeated spaces are skipped.
				foreach (string singleWord in line.Split(' '))
				{
					if (!string.IsNullOrEmpty(singleWord))
					{
						// Matching is case-sensitive, since the dictionary uses the default string
						// comparer, so "The" and "the" are separate entries.
						if (singleWordSection.ContainsKey(singleWord))
						{
							duplicateWordCount++;
						}
						else
						{
							// New words start with a count of 1; for example, update line "cat
							// dog" with "cat" already present adds "dog" and raises the duplicate
							// count by one.
							singleWordSection.Add(singleWord, 1);
						}
					}
				}
			}
			targetFileVersion = updateFileVersion;
			return true;
		}


		/// <summary>
		/// Fills the caller's collections as it reads; lines in an unknown or NotSet section are
		/// dropped.
		/// </summary>
		private static void LoadSectionData(string mapFileName, ref SortedDictionary<string, int> singleWordSection, ref List<string> wordPairsSection, ref int fileVersion)
		{
			ProcessingMode mode = ProcessingMode.NotSet;
			using (var fs = File.OpenRead(mapFileName))
			{
				using (var sr = new StreamReader(fs))
				{
					string lineItem;
					while ((lineItem = sr.ReadLine()) != null)
					{
						if (lineItem.Equals(SINGLE_WORD_SECTION_ID))
						{
							mode = ProcessingMode.SingleWords;
							continue; // continue while reading...
						}
						else if (lineItem.Equals(WORD_PAIRS_SECTION_ID))
						{
							mode = ProcessingMode.WordPairs;
							continue; // continue while reading...
						}
						else if (lineItem.Equals(VERSION_SECTION_ID))
						{
							mode = ProcessingMode.Version;
							continue; // continue while reading...
						}

						// Handle the version section.
						if (mode == ProcessingMode.Version)
						{
							// Every line in the version section overwrites the value, so the last
							// one read decides it, and a non-numeric line resets it to 0.
							AddFileVersion(lineItem, ref fileVersion);
						}

						// Handle the single word section.
						if (mode == ProcessingMode.SingleWords)
						{
							AddSingleWordEntry(lineItem, ref singleWordSection);
						}

						// Handle the word pairs section.
						if (mode == ProcessingMode.WordPairs)
						{
							// Word-pair lines are kept as whole trimmed lines, without parsing,
							// and written back verbatim.
							AddFileLineToCollection(lineItem, mode, ref wordPairsSection);
						}
					}
				}
			}
		}

		/// <summary>
		/// Unlike LoadSectionData, this keeps only each single-word line's text before any tab, and
		/// ignores word pairs entirely.
		/// </summary>
		private static void LoadUpdateData(string mapFileName, ref List<string> words, ref int fileVersion)
		{
			ProcessingMode mode = ProcessingMode.NotSet;
			using (var fs = File.OpenRead(mapFileName))
			{
				using (var sr = new StreamReader(fs))
				{
					string lineItem;
					while ((lineItem = sr.ReadLine()) != null)
					{
						if (lineItem.Equals(SINGLE_WORD_SECTION_ID))
						{
							mode = ProcessingMode.SingleWords;
							continue; // continue while reading...
						}
						else if (lineItem.Equals(WORD_PAIRS_SECTION_ID))
						{
							mode = ProcessingMode.WordPairs;
							continue; // continue while reading...
						}
						else if (lineItem.Equals(VERSION_SECTION_ID))
						{
							mode = ProcessingMode.Version;
							continue; // continue while reading...
						}

						// Handle the version section.
						if (mode == ProcessingMode.Version)
						{
							AddFileVersion(lineItem, ref fileVersion);
						}

						// Only the single word section is handled for updates.
						if (mode == ProcessingMode.SingleWords)
						{
							AddFileLineToCollection(lineItem, mode, ref words);
						}
					}
				}
			}
		}

		private static void AddFileVersion(string line, ref int fileVersion)
		{
			// Reset first so a line that does not parse leaves 0 rather than an earlier value.
			fileVersion = 0;
			int tmpFileVersion;
			if (int.TryParse(line, out tmpFileVersion))
			{
				fileVersion = tmpFileVersion;
			}
		}

		/// <summary>
		/// Blank lines are skipped; in the single-word section only the text before the first tab
		/// is kept, e.g. "hello\t12" becomes "hello".
		/// </summary>
		private static void AddFileLineToCollection(string line, ProcessingMode processingMode, ref List<string> collection)
		{
			if (string.IsNullOrEmpty(line)) { return; }

			string processedLine = string.Empty;
			if (processingMode == ProcessingMode.SingleWords)
			{
				processedLine = line.Contains("\t") ? line.Split('\t')[0] : line;
			}

			if (processingMode == ProcessingMode.WordPairs)
			{
				processedLine = line;
			}

			if (!string.IsNullOrEmpty(processedLine))
			{
				collection.Add(processedLine.Trim());
			}
		}

		/// <summary>
		/// Expects exactly "word&lt;TAB&gt;count"; a line without a tab, or with more than one tab,
		/// throws.
		/// </summary>
		private static void AddSingleWordEntry(string line, ref SortedDictionary<string, int> singleWordSection)
		{
			if (string.IsNullOrEmpty(line)) { return; }

			var splits = line.Split('\t');
			if (splits.Length != 2)
			{
				throw new ArgumentException(string.Format("The line {0} is incorrectly formed for the single word section.", line), "line");
			}

			if (string.IsNullOrEmpty(splits[0])) { return; }

			// Throws if the count is not an integer, or if the word already appeared earlier in
			// the same target file, because Add rejects duplicate keys.
			singleWordSection.Add(splits[0], int.Parse(splits[1]));
		}

		private static void CreateBackup(string targetMapName, string backupMapName)
		{
			Console.Write("Backing up target map file to {0} ...", backupMapName);
			// Only the backup name's file part is used, so the copy lands beside the target;
			// passing false makes File.Copy throw if a backup with that name already exists.
			File.Copy(targetMapName, Path.Combine(new string[] { Path.GetDirectoryName(targetMapName), Path.GetFileName(backupMapName) }), false);
			Console.WriteLine(" Done");
		}
		#endregion
		#region Setup Steps
		private static void Salutation()
        {
            var versionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            Console.WriteLine("Welnemex 3000 Word Prediction Map Patching Utility v" + versionInfo.FileVersion);
        }

        /// <summary>
        /// Exactly four paths are required: word update, word target, phonetic update and phonetic
        /// target, in that order.
        /// </summary>
        private static bool ValidateCommandLineArgs(string[] args)
        {
            if (args.Length != 4)
            {
                Console.WriteLine("Usage: WordPredictionMapPatcher.exe <update_word_map_path> <target_word_map_path> <update_phonetic_map_path> <target_phonetic_map_path>");
                return false;
            }
            else
            {
                return true;
            }
        }

		private static bool SetupWordMapUpdate(string[] args, out string updateMapName, out string targetMapName, out string backupMapName)
		{
			updateMapName = targetMapName = backupMapName = string.Empty;

			if (!ValidateCommandLineArgs(args)) { return false; }

			updateMapName = args[0];
			targetMapName = args[1];

			if (!File.Exists(updateMapName))
			{
				Console.WriteLine("Error: The specified update map file {0} does not exist.", updateMapName);
				return false;
			}

			if (!File.Exists(targetMapName))
			{
				Console.WriteLine("Error: The specified target map file {0} does not exist.", targetMapName);
				return false;
			}

			// The backup name is the target path plus a timestamp suffix taken when setup runs.
			backupMapName = string.Format("{0}.{1}", targetMapName, DateTime.Now.ToString("yyyyMMdd-mmss"));
			return true;
		}

		private static bool SetupPhoneticMapUpdate(string[] args, out string updateMapName, out string targetMapName, out string backupMapName)
		{
			updateMapName = targetMapName = backupMapName = string.Empty;

			if (!ValidateCommandLineArgs(args)) { return false; }

			// The third and fourth arguments are used here; the word map update reads the first
			// two.
			updateMapName = args[2];
			targetMapName = args[3];
			
			if (!File.Exists(updateMapName))
			{
				Console.WriteLine("Error: The specified update map file {0} does not exist.", updateMapName);
				return false;
			}

			if (!File.Exists(targetMapName))
			{
				Console.WriteLine("Error: The specified target map file {0} does not exist.", targetMapName);
				return false;
			}

			backupMapName = string.Format("{0}.{1}", targetMapName, DateTime.Now.ToString("yyyyMMdd-mmss"));
			return true;
		}
		#endregion
	}
}
