/*
 * Edits a line-based text file in place. Each public method opens the file for exclusive access,
 * reads every line into a list, applies one list edit and writes the whole list back before
 * closing. The private helpers split this into open-with-retry, read, edit and write-and-close
 * steps. When an edit reports no match, the public method closes the stream without writing. Lines
 * are compared by exact text, and edits touch only the first matching line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Threading;

namespace GarraDor
{
	public class KSpoolFileManager
	{
		/// <summary>
		/// Bounds the retry loop in OpenFileAsStream to 100 attempts with a 50 ms sleep after each
		/// failure. A locked file is therefore waited on for roughly five seconds before the caller
		/// gets null.
		/// </summary>
		const int MAX_FILE_OPEN_ATTEMPTS = 100;

		/// <summary>
		/// Returns false and leaves the file untouched if the file cannot be opened or no line
		/// equals entry.
		/// </summary>
		public bool MoveEntryToTopOfFile(string fileName, string entry)
		{
			bool success = true;
			List<string> lstfileLines = null;

			Stream stream = OpenFileAsStream(fileName);
			if (stream == null) {
				success = false;
			}

			if (success) {
				lstfileLines = ReadFileLinesFromStream(stream);
				success = MoveEntryToTopOfLines(ref lstfileLines, entry);
			}
			if (success) {
				success = WriteFileLinesToStreamAndClose(ref stream, lstfileLines);
			}
			else {
				// Releases the exclusive lock when the write step is skipped. On the success path,
				// WriteFileLinesToStreamAndClose closes the stream instead.
				if (stream != null) {
					stream.Close();
				}
			}
			return success;
		}

		/// <summary>
		/// Swaps the first exact match of oldEntry for newEntry in place, so the line keeps its
		/// position.
		/// </summary>
		public bool ReplaceEntryInFile(string fileName, string oldEntry, string newEntry)
		{
			bool success = true;
			Stream stream = OpenFileAsStream(fileName);
			List<string> fileLines = null;

			if (stream == null) {
				success = false;
			}

			if (success) {
				fileLines = ReadFileLinesFromStream(stream);
				success = ReplaceEntryInLines(ref fileLines, oldEntry, newEntry);
			}
			if (success) {
				success = WriteFileLinesToStreamAndClose(ref stream, fileLines);
			}
			else {
				if (stream != null) {
					stream.Close();
				}
			}
			return success;
		}

		private bool ReplaceEntryInLines(ref List<string> lines, string oldEntry, string newEntry)
		{
			bool success = false;
			// List.IndexOf uses ordinal string equality and finds only the first match, so a later
			// duplicate keeps oldEntry.
			int index = lines.IndexOf(oldEntry);
			
			if(index > -1) {
				lines[index] = newEntry;
				success = true;
			}
			else {
				success = false;
			}

			return success;
		}

		public bool MoveEntryToEndOfFile(string fileName, string entry)
		{
			bool success = true;
			List<string> lstfileLines = null;

			Stream stream = OpenFileAsStream(fileName);
			if (stream == null) {
				success = false;
			}

			if (success) {
				lstfileLines = ReadFileLinesFromStream(stream);
				success = MoveEntryToEndOfLines(ref lstfileLines, entry);
			}
			if (success) {
				success = WriteFileLinesToStreamAndClose(ref stream, lstfileLines);
			}
			else {
				if (stream != null) {
					stream.Close();
				}
			}
			return success;
		}

		/// <summary>
		/// Unlike the other public methods, this returns false only when the file cannot be opened.
		/// A missing entry still returns true, and the file is then closed without being rewritten.
		/// </summary>
		public bool DeleteTextEntryFromFile(string fileName, string entry)
		{
			Stream stream = OpenFileAsStream(fileName);
			if (stream == null) {
				return false;
			}

			List<string> lstfileLines = ReadFileLinesFromStream(stream);
			if (DeleteTextEntryFromLines(ref lstfileLines, entry)) {
				WriteFileLinesToStreamAndClose(ref stream, lstfileLines);
			}
			else {
				stream.Close();
			}
			return true;
		}

		private bool MoveEntryToTopOfLines(ref List<string> lines, string entry)
		{
			if (!lines.Contains(entry)) {
				return false;
			}
			// Remove drops only the first occurrence. For example, with [x, a, y, a] and entry a
			// the list becomes [x, y, a], then [a, x, y, a], so the line count never changes.
			lines.Remove(entry);
			lines.Insert(0, entry);

			return true;
		}

		private bool MoveEntryToEndOfLines(ref List<string> lines, string entry)
		{
			if (!lines.Contains(entry)) {
				return false;
			}
			lines.Remove(entry);
			lines.Add(entry);

			return true;
		}

		private bool DeleteTextEntryFromLines(ref List<string> lines, string entry)
		{
			if (!lines.Contains(entry)) {
				return false;
			}
			lines.Remove(entry);
			return true;
		}
	
		/// <summary>
		/// Appends entry only if no line equals it, so repeated calls leave one copy. The file is
		/// rewritten even when nothing was added.
		/// </summary>
		public bool AddTextEntryToFile(string fileName, string entry)
		{
			bool success = true;
			List<string> fileLines = null;

			Stream stream = OpenFileAsStream(fileName);
			if (stream == null) {
				success = false;
			}

			if (success) {
				fileLines = ReadFileLinesFromStream(stream);
				if (!fileLines.Contains(entry)) {
					fileLines.Add(entry);
				}
			}
			if (success) {
				success = WriteFileLinesToStreamAndClose(ref stream, fileLines);
			}
			else {
				if (stream != null) {
					stream.Close();
				}
			}
			return success;
		}

		private Stream OpenFileAsStream(string fileName)
		{
			int attemptCount = 0;
			Stream stream = null; 

			while (stream == null && attemptCount < MAX_FILE_OPEN_ATTEMPTS) {
				try {
					// FileShare.None holds an exclusive lock for the whole read-modify-write. With
					// OpenOrCreate, a missing file becomes an empty one, so callers see zero lines
					// rather than an error. Any exception, not only a sharing violation, causes a
					// retry.
					stream = File.Open(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
				}
				catch {
					Thread.Sleep(50);
				}
				attemptCount++;
			}
			return stream;
		}

		private List<string> ReadFileLinesFromStream(Stream stream)
		{
			StreamReader reader = null;
			List<string> list = new List<string>();

			// Rewinds so reading starts at the beginning. The reader is not disposed, because
			// disposing a StreamReader closes its stream, which the write step still needs.
			stream.Seek(0, SeekOrigin.Begin);
			reader = new StreamReader(stream);
			while (!reader.EndOfStream) {
				// A final newline adds no empty entry, because EndOfStream is true after the last
				// ReadLine. An empty file gives an empty list.
				list.Add(reader.ReadLine());
			}
			return list;
		}

		private bool WriteFileLinesToStreamAndClose(ref Stream stream, List<string> lstFileLines)
		{
			stream.Seek(0, SeekOrigin.Begin);
			// Truncating before writing means shorter new content leaves no tail of the old file
			// behind.
			stream.SetLength(0);

			StreamWriter writer = new StreamWriter(stream);
			foreach (string line in lstFileLines) {
				writer.WriteLine(line);
			}
			// Closing the writer flushes it and closes the underlying stream, which releases the
			// lock. Because stream is passed by ref, the caller's variable is also set to null.
			// The method returns true on every path that completes.
			writer.Close();
			stream = null;

			return true;
		}

	}
}
