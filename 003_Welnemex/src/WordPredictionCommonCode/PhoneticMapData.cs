/*
 * Reads a phonetic map text file into a dictionary that maps each sound to the set of sounds that
 * may replace it. LoadFromFile runs a small state machine (Unknown, Version, PhoneticMap). A
 * version header has to come before any data. After that, each line is read as a sound, a tab, and
 * a comma-separated list of substitutes. Loading adds to whatever Data already holds and does not
 * replace it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Welnemex.WordPredictionCommonCode
{
    public class PhoneticMapData
    {
        #region Fields

        private Dictionary<string, HashSet<string>> _data;

        #endregion Fields

        #region Properties

        public int Version { get; private set; }

        /// <summary>
        /// Created on first access, so callers never get null.
        /// </summary>
        public Dictionary<string, HashSet<string>> Data
        {
            get
            {
                if (_data == null)
                    _data = new Dictionary<string, HashSet<string>>();

                return _data;
            }
        }

        #endregion Properties

        #region Operations

        public void LoadFromFile(string fileName)
        {
            const int LATEST_FILE_VERSION = 3;

            ProcessingState state = ProcessingState.Unknown;

            foreach (string rawDataLine in File.ReadLines(fileName))
            {
                // Everything after the first '#' is a comment, so "ph\tf, v # note" becomes
                // "ph\tf, v". A line that is only a comment becomes empty and is skipped.
                string dataLine = rawDataLine.Split(new char[] { '#' }, 2)[0].Trim();

                if (!string.IsNullOrEmpty(dataLine))
                {
                    Regex versionHeaderRegex = new Regex(@"^(?i)(PhoneticMap file version){1}\s{1}[\d]+$");

                    // The header is recognised only while the state is still Unknown, and
                    // non-matching lines before it are ignored. Once the map section has started,
                    // a second header has no tab, so it is rejected as a bad data line.
                    if (state == ProcessingState.Unknown && versionHeaderRegex.IsMatch(dataLine))
                        state = ProcessingState.Version;

                    if (state == ProcessingState.Version)
                    {
                        int version;

                        // The version is built from every digit in the line, so "PhoneticMap file
                        // version 3" gives 3. A result of 0 or above LATEST_FILE_VERSION throws.
                        if (int.TryParse(new string(dataLine.Where(c => Char.IsDigit(c)).ToArray()), out version) &&
                            version > 0 && version <= LATEST_FILE_VERSION)
                        {
                            state = ProcessingState.PhoneticMap;
                            Version = version;
                        }
                        else
                            throw new InvalidDataException("An invalid phonetic map file version was found.");
                    }
                    else
                    {
                        if (state == ProcessingState.PhoneticMap)
                        {
                            string[] results = dataLine.Split('\t');

                            if (results.Length != 2)
                                throw new InvalidDataException("An invalid data line was found during phonetic map file processing.");

                            string sound = results[0];
                            // For "ph\tf, v" the sound is "ph" and the substitutes are {"f", "v"}.
                            // If the same sound appears again later, its substitutes are unioned
                            // into the existing set.
                            HashSet<string> substitueSounds = new HashSet<string>(results[1].Split(',').Select(dest => dest.Trim()));

                            if (Data.ContainsKey(sound))
                            {
                                foreach (string substitueSound in substitueSounds)
                                    Data[sound].Add(substitueSound);
                            }
                            else
                                Data.Add(sound, substitueSounds);
                        }
                    }
                }
            }

            // A file without a matching header never leaves Unknown and throws here. A file with
            // only a header passes and leaves Data unchanged.
            if (state == ProcessingState.Unknown)
                throw new InvalidDataException("An invalid phonetic map file was provided.");
        }

        #endregion Operations

        enum ProcessingState
        {
            Unknown = 0x00,
            Version = 0x01,
            PhoneticMap = 0x02
        }
    }
}
