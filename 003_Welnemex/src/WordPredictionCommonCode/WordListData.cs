/*
 * Reads and writes a word list text file made of a version header line followed by one entry per
 * line, which WordListItem parses and formats. LoadFromFile trims each line, checks the header
 * against LATEST_FILE_VERSION and appends to Data every entry that yields a word. SaveToFile
 * writes the header, a blank line and each item's ToString. The version read from the header is
 * kept in _fileVersion and passed to each item, so entries only parse once the header has been
 * read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Welnemex.WordPredictionCommonCode
{
    public class WordListData
    {
        public List<WordListItem> Data { get; private set; } = new List<WordListItem>(); //20.0.0

        private const int LATEST_FILE_VERSION = 1;
        /// <summary>
        /// Stays 0 until a header line is read, and only Clear resets it.
        /// </summary>
        int _fileVersion;

        public void Clear()
        {
            Data.Clear();
            _fileVersion = 0;
        }

        public void LoadFromFile(string fileName)
        {
            if (Data == null) //20.0.0, always initialized in constructor
            {
                Data = new List<WordListItem>();
            }

            // trim all lines
            // skip empty lines
            // skip comment lines, starting with a '#'
            // stop at end of file
            // process nonempty lines into a list per the file format

            foreach (string line in File.ReadLines(fileName).Select(line => line.Trim()))
            {
                if (!string.IsNullOrEmpty(line))
                {
                    if (line.StartsWith("WordList file version"))
                    {
                        // The text after the prefix, such as " 1" from "WordList file version 1",
                        // parses because int.TryParse allows surrounding white space.
                        if (!int.TryParse(line.Substring("WordList file version".Length), out _fileVersion))
                        {
                            throw new InvalidDataException("An invalid word list file was provided.");
                        }

                        if (_fileVersion < 1 || _fileVersion > LATEST_FILE_VERSION)
                        {
                            throw new InvalidDataException("An invalid file version was provided.");
                        }


                    }
                    else
                    {
                        // Lines before the header are parsed with version 0, and comment-only
                        // lines reduce to nothing, so both give an item with no Word and are
                        // dropped below.
                        WordListItem thisitem = new WordListItem(line, _fileVersion);

                        if (!string.IsNullOrEmpty(thisitem.Word))
                        {
                            // Items are appended, so loading twice without Clear keeps the earlier
                            // entries.
                            Data.Add(thisitem);
                        }
                    }
                }
            }

            

            if (_fileVersion < 1)
            {
                throw new InvalidDataException("An invalid word list file was provided - no version data was found!");
            }
        }

        public void SaveToFile(string fileName)
        {
            //Don't write blank files.
            if (Data == null)
            {
                return;
            }

            List<string> lines = new List<string>();

            // The header always carries LATEST_FILE_VERSION, and the blank line after it is
            // skipped on load.
            lines.Add(string.Format("WordList file version {0}", LATEST_FILE_VERSION));
            lines.Add(string.Empty);

            foreach (WordListItem item in Data)
            {
                lines.Add(item.ToString());
            }

            File.WriteAllLines(fileName, lines);
        }
    }
}
