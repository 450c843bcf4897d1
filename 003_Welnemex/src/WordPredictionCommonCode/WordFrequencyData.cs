/*
 * Reads and writes a word-frequency text file made of [VERSION], [COMMENT], [SINGLE WORDS] and
 * [WORD PAIRS] sections. LoadFromFile trims each line, switches state on section headers and
 * checks the version. It then hands each data line, with the current version and state, to a
 * WordFrequencyItem, which parses it into a word, an optional paired word and a frequency.
 * SaveToFile writes Data back in the same section layout using WordFrequencyItem.ToString.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Welnemex.WordPredictionCommonCode
{
    public class WordFrequencyItem
    {
        #region Properties

        public string Word { get; set; }

        public int Frequency { get; set; }

        public string PairedWord { get; set; }

        #endregion Properties

        #region Construction

        public WordFrequencyItem() { }

        /// <summary>
        /// Parses dataLine straight away, so an unsupported version throws from the constructor.
        /// Under a state other than the two word sections, the item is left with a null Word.
        /// </summary>
        public WordFrequencyItem(string dataLine, int version, WordFrequencyData.ProcessingState state) { Parse(dataLine, version, state); }

        #endregion Construction

        #region Operations

        /// <summary>
        /// Fields are tab-separated: a single word gives "the\t10" and a pair gives "of\tthe\t3",
        /// which matches what Parse splits on.
        /// </summary>
        public override string ToString()
        {
            string dataString = Word;

            if (!string.IsNullOrEmpty(PairedWord))
                dataString += "\t" + PairedWord;

            dataString += string.Format("\t{0}", Frequency);

            return dataString;
        }

        #endregion Operations

        #region helpers

        void Parse(string dataLine, int version, WordFrequencyData.ProcessingState state)
        {
            if (version == 2 || version == 1)
            {
                if (state == WordFrequencyData.ProcessingState.SingleWords)
                {
                    // Splits before each whitespace that is followed by a digit, so "new york 12"
                    // gives "new york" and " 12", and int.TryParse accepts the leading space. A
                    // word containing such a gap, as in "route 66 5", yields three parts and
                    // throws.
                    string[] results = Regex.Split(dataLine, "(?!\\\")(?=\\s\\d)");

                    if (results.Length != 2 || !int.TryParse(results[1], out int frequency))
                        throw new InvalidDataException("Invalid data found during single words processing.");

                    Word = results[0].Trim();
                    Frequency = frequency;
                }

                if (state == WordFrequencyData.ProcessingState.WordPairs)
                {
                    string[] results = dataLine.Split('\t');

                    // Pair lines need exactly three tab-separated fields: word, paired word and
                    // frequency.
                    if (results.Length != 3 || !int.TryParse(results[2], out int frequency))
                        throw new InvalidDataException("Invalid data found during word pairs processing.");

                    Word = results[0].Trim();
                    PairedWord = results[1].Trim();
                    Frequency = frequency;
                }
            }
            else
                throw new InvalidDataException(string.Format("An unknown file version {0} was found during data line parsing.", version));
        }

        #endregion helpers
    }

    public class WordFrequencyData
    {
        #region Fields

        /// <summary>
        /// Set by the [VERSION] section and kept across LoadFromFile calls. On a new object it is
        /// 0, so word lines read before any version section reach Parse with version 0 and throw.
        /// </summary>
        private int _version;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Loading appends to this list without clearing it.
        /// </summary>
        public List<WordFrequencyItem> Data { get; } = new List<WordFrequencyItem>();

        #endregion Properties

        #region Constructor

        public WordFrequencyData() { }

        #endregion Constructor

        #region Operations

        public void LoadFromFile(string fileName)
        {
            const int LATEST_FILE_VERSION = 2;

            ProcessingState state = ProcessingState.Unknown;

            foreach (string dataLine in File.ReadLines(fileName).Select(line => line.Trim()))
            {
                // Only whole lines starting with '#' are comments; a '#' later in a line stays as
                // data. Section headers must match exactly, in upper case.
                if (!string.IsNullOrEmpty(dataLine) && !dataLine.StartsWith("#"))
                {
                    if (dataLine.Equals("[SINGLE WORDS]"))
                    {
                        state = ProcessingState.SingleWords;
                        continue;
                    }

                    if (dataLine.Equals("[WORD PAIRS]"))
                    {
                        state = ProcessingState.WordPairs;
                        continue;
                    }

                    if (dataLine.Equals("[VERSION]"))
                    {
                        state = ProcessingState.Version;
                        continue;
                    }

                    if (dataLine.Equals("[COMMENT]"))
                    {
                        state = ProcessingState.Comment;
                        continue;
                    }

                    // Lines under [COMMENT] are skipped until the next section header.
                    if (state == ProcessingState.Comment)
                        continue;

                    if (state == ProcessingState.Version)
                    {
                        if (!int.TryParse(dataLine, out _version))
                            throw new InvalidDataException(string.Format("Invalid file version data - could not parse version number: {0}", dataLine));

                        if (_version < 1 || _version > LATEST_FILE_VERSION)
                            throw new InvalidDataException(string.Format("An invalid file version was found: {0}", _version));

                        // After the version line, the state goes back to Unknown, so any data line
                        // before a section header reaches Parse with state Unknown, gets no word
                        // and is not stored.
                        state = ProcessingState.Unknown;
                        continue;
                    }

                    WordFrequencyItem item = new WordFrequencyItem(dataLine, _version, state);
                    if (item.Word != null)
                        Data.Add(item);
                }
            }

            // The state is Unknown here when the file is empty or when its last section was
            // [VERSION].
            if (state == ProcessingState.Unknown)
                throw new InvalidDataException("An unknown processing state was encountered.");
        }

        public void SaveToFile(string fileName)
        {
            const int LATEST_FILE_VERSION = 2;

            // An empty name returns without writing anything and without telling the caller.
            if (string.IsNullOrEmpty(fileName))
                return;

            List<string> dataOut = new List<string>();

            // The version written is always LATEST_FILE_VERSION, whatever version was loaded, and
            // File.WriteAllLines replaces any existing file.
            dataOut.Add("[VERSION]");
            dataOut.Add(LATEST_FILE_VERSION.ToString());
            dataOut.Add("[SINGLE WORDS]");

            // Items with a null or empty PairedWord go to the single-words section; all others go
            // to word pairs.
            List<WordFrequencyItem> singleWords = Data.Where(x => string.IsNullOrEmpty(x.PairedWord)).ToList();

            foreach (WordFrequencyItem singleWord in singleWords)
                dataOut.Add(singleWord.ToString());

            dataOut.Add("[WORD PAIRS]");

            IEnumerable<WordFrequencyItem> wordPairs = Data.Where(x => !string.IsNullOrEmpty(x.PairedWord));

            foreach (WordFrequencyItem wordPair in wordPairs)
                dataOut.Add(wordPair.ToString());

            File.WriteAllLines(fileName, dataOut);
        }

        #endregion Operations

        public enum ProcessingState
        {
            Unknown = 0x00,
            Version = 0x01,
            SingleWords = 0x02,
            WordPairs = 0x03,
            Comment = 0x04
        }
    }
}
