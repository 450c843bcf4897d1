/*
 * Holds one word list entry, a word with an optional description and associated words, and
 * converts it to and from one text line of semicolon-separated fields. Parse strips an unescaped
 * '#' comment, splits on unescaped semicolons, drops quotes from the word, unescapes the
 * description and trims each comma-separated associated word. ToString writes the fields back,
 * quoting a word that contains a space and escaping the description so it survives the next Parse.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Welnemex.WordPredictionCommonCode
{
    public class WordListItem
    {
        public string Word { get; set; }
        public string Description { get; set; }


        private List<string> _associatedWords;
        /// <summary>
        /// Created on first read, so it is never null and callers can add to it directly.
        /// </summary>
        public List<string> AssociatedWords
        {
            get
            {
                if (_associatedWords == null)
                {
                    _associatedWords = new List<string>();
                }
                return _associatedWords;
            }
        }

        public WordListItem()
        {
            
        }

        public WordListItem(string dataline, int version)
        {
            Parse(dataline, version);
        }

        /// <summary>
        /// The description slot is kept when associated words follow: Word "ice cream" with no
        /// description and words a, b gives the line "ice cream"; ; a, b (quotes included), while
        /// description "cold" and no words gives "ice cream"; cold.
        /// </summary>
        public override string ToString()
        {
            string word = Word;
            if (word.Contains(" "))
            {
                word = string.Format("\"{0}\"", word);
            }

            if (AssociatedWords.Count > 0)
            {
                word += "; ";
            }

            if (!string.IsNullOrEmpty(Description))
            {
                if (AssociatedWords.Count == 0)
                {
                    word += "; ";
                }

                word += EscapeString(Description);
            }

            if (AssociatedWords.Count > 0)
            {
                word += "; ";
                word += string.Join(", ", AssociatedWords);
            }

            return word;
        }

        /// <summary>
        /// Backslashes are doubled first so the backslashes added for '#', ';' and '"' are not
        /// doubled again; Parse reverses this with its unescape regex.
        /// </summary>
        private string EscapeString(string s)
        {
            s = s.Replace("\\", "\\\\");
            s = s.Replace("#", "\\#");
            s = s.Replace(";", "\\;");
            s = s.Replace("\"", "\\\"");

            return s;

        }

        /// <summary>
        /// Does nothing for a version below 1, leaving Word null so WordListData drops the line.
        /// </summary>
        private void Parse(string dataline, int version)
        {
            if (version >= 1)
            {

                //Remove any comments from the dataline: a "#" after an even number of backslashes.
                Match comment = Regex.Match(dataline, "(?<!\\\\)(?:\\\\\\\\)*#");
                if (comment.Success)
                {
                    // Keeps everything before the '#', including an even run of backslashes: "cat
                    // # pet" matches at index 4 with length 1, giving "cat ". An escaped "\#" does
                    // not match.
                    dataline = dataline.Substring(0, comment.Index + comment.Length - 1);
                }

                //If the dataline is empty, skip it.
                if (string.IsNullOrEmpty(dataline))
                {
                    return;
                }

                // Set only once the line has content, so a blank or comment-only line leaves
                // Description null.
                Description = string.Empty;

                //Line is formatted as:
                /*
                 * Word, key phrase, or name
                 * Definition
                 * Comma-delimited list of alternates

                   The definition and alternate sections are optional.
                   Words and their definition and alternates are separated by semi-colons.
                   Word and definition work like a dictionary.
                   Word and alternates identifies word classes that can be predicted via the entry.

                */

                String[] bits = Regex.Split(dataline, "(?<=(?<!\\\\)(?:\\\\\\\\)*);");

                if (bits.Length == 0)
                {
                    throw new InvalidDataException("Invalid data found during word list processing.");
                }

                // The word comes from the first field with every double quote removed; it is not
                // unescaped.
                Word = bits[0].Trim().Replace("\"", string.Empty);

                if (bits.Count() > 3)
                {
                    // With more than three fields the word is still kept, but the description
                    // holds this message and no associated words are read.
                    Description = "The dataline for this item contains invalid formatting.";
                    return;
                }

                if (bits.Count() >= 2)
                {
                    Description = bits[1].Trim();
                    // Removes the backslash in front of '\', ';', '"' or '#', reversing
                    // EscapeString.
                    Description = Regex.Replace(Description, "\\\\([\\\\;\"#])", "$1");
                }

                if (bits.Count() == 3)
                {
                    // " a, b" becomes "a" and "b"; a blank third field gives one empty string.
                    AssociatedWords.AddRange(bits[2].Split(','));

                    for (int x = 0; x < AssociatedWords.Count(); x++)
                    {
                        AssociatedWords[x] = AssociatedWords[x].Trim();
                    }
                }

            }

        }
    }
}
