/*
 * Serves word predictions from a WordPredictionTrieNode of words, word pairs and named word lists,
 * and widens lookups with sound substitutions from a PhoneticMapTrieNode. Each search kind keeps
 * its own results and enumerator in fields. A First... method runs the query, stores the results
 * and returns the first match. The matching Next... method steps the stored enumerator, returning
 * an empty string when there is no match or the end is reached. Load... methods hand file reading
 * to WordPredictionFileOperations and report InvalidDataException or IOException as false plus
 * ErrorMessage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welnemex.WordPredictionCommonCode;

namespace Welnemex.WordPredictionEngine
{
    public class WordPredictionEngine : IWordPredictionEngine
    {
        #region Fields

        /// <summary>
        /// The enumerator walks this dictionary's keys. Changing the dictionary while that
        /// enumerator is in use makes the next MoveNext throw InvalidOperationException.
        /// </summary>
        private IDictionary<string, WordPredictionPayload> _wordSearchResults;
        private IEnumerator<string> _wordSearchIterator;
        /// <summary>
        /// Holds the paired words of the single entry matched by FirstWordPair.
        /// </summary>
        private List<string> _wordPairsSearchResults;
        private IEnumerator<string> _wordPairsSearchIterator;
        private IDictionary<string, WordPredictionPayload> _wordListSearchResults;
        private IEnumerator<string> _wordListSearchIterator;
        private IList<string> _wordListRelatedWordsSearchResults;
        private IEnumerator<string> _wordListRelatedWordsSearchIterator;

        #endregion Fields

        #region Properties

        public string ErrorMessage { get; private set; }

        #endregion Properties

        #region Member Variables

        /// <summary>
        /// Both roots are passed by ref to the WordPredictionFileOperations calls, so those calls
        /// may replace them.
        /// </summary>
        WordPredictionTrieNode _predictionNode = new WordPredictionTrieNode();

        PhoneticMapTrieNode _phoneticMapNode = new PhoneticMapTrieNode();

        #endregion Member Variables

        #region Construction

        public WordPredictionEngine()
        {
        }

        #endregion Construction

        #region Operations

        /// <summary>
        /// Returns the word itself plus one variant for each substitute of each loaded sound the
        /// word begins with, with the matched sound replaced. With "ph" mapped to "f", "phone"
        /// gives "phone" and "fone". The HashSet removes repeats, and a null or empty word gives an
        /// empty list.
        /// </summary>
        List<string> GenerateTestWordsList(string testWord, PhoneticMapTrieNode map)
        {
            HashSet<string> testWordsList = new HashSet<string>();

            if (!string.IsNullOrEmpty(testWord))
            {
                testWordsList.Add(testWord);

                // LoadedSoundsCount enumerates the whole map on every call. When nothing is
                // loaded, the word is searched as it is.
                if (map != null && map.LoadedSoundsCount() > 0)
                {
                    IDictionary<string, PhoneticMapPayload> foundPhoneticSubstitues = new Dictionary<string, PhoneticMapPayload>();

                    map.GetSubstitueSounds(testWord, ref foundPhoneticSubstitues);

                    foreach (string sound in foundPhoneticSubstitues.Keys)
                        foreach (string substitueSound in foundPhoneticSubstitues[sound].SubstitueSounds)
                            testWordsList.Add(substitueSound + testWord.Substring(sound.Length));
                }
            }

            return testWordsList.ToList();
        }

        public int WordListWordsCount(string wordListName)
        {
            if (string.IsNullOrEmpty(wordListName))
                throw new ArgumentException("A word list name must be provided.");

            return _predictionNode.GetWordListWords(wordListName).Keys.Count();
        }

        public int WordCount() { return _predictionNode.LoadedWordsCount(); }

        public int PhoneticMapCount()
        {
            IDictionary<string, PhoneticMapPayload> payloads = new Dictionary<string, PhoneticMapPayload>();

            // Counts the same payload-bearing nodes as PhoneticMapTrieNode.LoadedSoundsCount.
            _phoneticMapNode.EnumerateAllSounds(string.Empty, ref payloads);

            return payloads.Keys.Count();
        }

        public string FirstRelatedWord(string wordListName, string testWord)
        {
            // The old results are dropped first, so that if the new search finds nothing,
            // NextRelatedWord sees a null enumerator and returns empty.
            _wordListRelatedWordsSearchResults = null;
            _wordListRelatedWordsSearchIterator = null;

            _wordListRelatedWordsSearchResults = _predictionNode.GetMatchingWordListWordRelatedWords(testWord, wordListName);

            if (_wordListRelatedWordsSearchResults.Count == 0)
                return string.Empty;

            _wordListRelatedWordsSearchIterator = _wordListRelatedWordsSearchResults.GetEnumerator();
            // A new enumerator sits before the first item, so one MoveNext is needed to make
            // Current the first match.
            _wordListRelatedWordsSearchIterator.MoveNext();

            return _wordListRelatedWordsSearchIterator.Current;
        }

        public string FirstSingleWord(string testWord)
        {
            _wordSearchIterator = null;

            if (_wordSearchResults == null)
                _wordSearchResults = new Dictionary<string, WordPredictionPayload>();

            // The enumerator is set to null before the reused dictionary is cleared, so no live
            // enumerator sees the change.
            _wordSearchResults.Clear();

            // Results for the typed word and each phonetic variant collect in one dictionary, so a
            // word matched by several variants appears only once.
            foreach (string word in GenerateTestWordsList(testWord, _phoneticMapNode))
                _predictionNode.GetMatchingWords(word, ref _wordSearchResults);

            if (_wordSearchResults.Count == 0)
                return string.Empty;

            _wordSearchIterator = _wordSearchResults.Keys.GetEnumerator();
            _wordSearchIterator.MoveNext();

            return _wordSearchIterator.Current;
        }

        public string FirstWordListKeyWord(string wordListName)
        {
            _wordListSearchResults = null;
            _wordListSearchIterator = null;

            _wordListSearchResults = _predictionNode.GetWordListWords(wordListName);

            if (_wordListSearchResults.Count == 0)
                return string.Empty;

            _wordListSearchIterator = _wordListSearchResults.Keys.GetEnumerator();
            _wordListSearchIterator.MoveNext();

            return _wordListSearchIterator.Current;
        }

        public string FirstWordPair(string firstWord, string secondWord)
        {
            _wordPairsSearchIterator = null;

            if (_wordPairsSearchResults == null)
                _wordPairsSearchResults = new List<string>();

            _wordPairsSearchResults.Clear();

            // The second word takes priority as the lookup key; the first is used only when the
            // second is null or empty.
            string testWord = string.IsNullOrEmpty(secondWord) ? firstWord : secondWord;

            if (string.IsNullOrEmpty(testWord))
                return string.Empty;

            IDictionary<string, WordPredictionPayload> pairsDictionary = new Dictionary<string, WordPredictionPayload>();

            foreach (string word in GenerateTestWordsList(testWord, _phoneticMapNode))
                _predictionNode.GetMatchingWordPairs(word, ref pairsDictionary);

            // Paired words are listed only when the variants match exactly one entry. No match, or
            // several, returns empty and leaves the enumerator null.
            if (pairsDictionary.Count != 1)
                return string.Empty;

            _wordPairsSearchResults.AddRange(pairsDictionary.Values.ElementAt(0).GetPairedWords().Keys);

            _wordPairsSearchIterator = _wordPairsSearchResults.GetEnumerator();
            _wordPairsSearchIterator.MoveNext();

            return _wordPairsSearchIterator.Current;
        }

        public long GetSingleWordFrequency(string testWord)
        {
            WordPredictionTrieNode wordNode = _predictionNode[testWord];

            // A missing word, or a node without a payload, gives frequency 0.
            return wordNode == null || wordNode.Payload == null ? 0 : wordNode.Payload.WordFrequency;
        }

        public bool GetWordDescription(string wordListName, string testWord, out string description)
        {
            // description stays empty whenever the word is not in the list.
            description = string.Empty;
            bool foundWord = _predictionNode.WordListContainsWord(testWord, wordListName);

            if (foundWord)
                description = _predictionNode.GetMatchingWordListWordDescription(testWord, wordListName);

            return foundWord;
        }

        public void IncrementSingleWord(string testWord)
        {
            _predictionNode.AddWord(testWord);
        }

        public void IncrementWordPair(string testWord, string pairedWord)
        {
            _predictionNode.AddWordPair(testWord, pairedWord, 0);
        }

        public bool LoadPhoneticMap(string fileName)
        {
            // ErrorMessage is cleared first, so it is empty after a true result. Exception types
            // other than the two caught here reach the caller.
            ErrorMessage = string.Empty;
            bool loaded = false;

            try
            {
                WordPredictionFileOperations.LoadPhoneticMapFromFile(fileName, ref _phoneticMapNode);

                loaded = true;
            }
            catch (System.IO.InvalidDataException exception)
            {
                ErrorMessage = string.Format("Invalid phonetic map file. {0}", exception.Message);
            }
            catch (System.IO.IOException exception)
            {
                ErrorMessage = string.Format("Error reading phonetic map file. {0}", exception.Message);
            }

            return loaded;
        }

        public bool LoadWordFrequencies(string fileName)
        {
            ErrorMessage = string.Empty;
            bool loaded = false;

            try
            {
                WordPredictionFileOperations.LoadWordFrequenciesFromFile(fileName, ref _predictionNode);

                loaded = true;
            }
            catch (System.IO.InvalidDataException exception)
            {
                ErrorMessage = string.Format("Invalid word frequency file : {0}", exception.Message);
            }
            catch (System.IO.IOException exception)
            {
                ErrorMessage = string.Format("Error reading word frequency file : {0}", exception.Message);
            }

            return loaded;
        }

        public bool IsWordListLoaded(string listName)
        {
            return _predictionNode.GetWordListWords(listName).Count > 0;
        }

        public bool LoadWordList(string listName, string fileName, bool addToPredictor, bool forceReload = false)
        {
            // An already loaded list returns true without reading the file or clearing
            // ErrorMessage. A list with no words counts as not loaded and is read again.
            if (!forceReload && IsWordListLoaded(listName))
                return true;

            bool loaded = false;
            ErrorMessage = string.Empty;

            try
            {
                WordPredictionFileOperations.LoadWordListFromFile(fileName, listName, addToPredictor, ref _predictionNode);

                loaded = true;
            }
            catch (System.IO.InvalidDataException exception)
            {
                ErrorMessage = string.Format("Invalid word list file. {0}", exception.Message);
            }
            catch (System.IO.IOException exception)
            {
                ErrorMessage = string.Format("Error reading word list file. {0}", exception.Message);
            }

            return loaded;
        }

        public string NextRelatedWord()
        {
            if (_wordListRelatedWordsSearchIterator == null)
                return string.Empty;

            if (!_wordListRelatedWordsSearchIterator.MoveNext())
                return string.Empty;

            return _wordListRelatedWordsSearchIterator.Current;
        }

        public string NextSingleWord()
        {
            if (_wordSearchIterator == null)
                return string.Empty;

            if (!_wordSearchIterator.MoveNext())
                return string.Empty;

            return _wordSearchIterator.Current;
        }

        public string NextWordListKeyWord()
        {
            if (_wordListSearchIterator == null)
                return string.Empty;

            if (!_wordListSearchIterator.MoveNext())
                return string.Empty;

            return _wordListSearchIterator.Current;
        }

        public string NextWordPair()
        {
            if (_wordPairsSearchIterator == null)
                return string.Empty;

            if (!_wordPairsSearchIterator.MoveNext())
                return string.Empty;

            return _wordPairsSearchIterator.Current;
        }

        public bool SaveWordFrequencies(string fileName)
        {
            // Only the name is checked here. Exceptions from the save are not caught, so true
            // means the save call returned.
            if (string.IsNullOrEmpty(fileName))
            {
                ErrorMessage = "A filename must be provided.";
                return false;
            }

            WordPredictionFileOperations.SaveWordFrequenciesToFile(fileName, ref _predictionNode);
            return true;
        }

        public bool SaveWordList(string listName, string fileName)
        {
            if (string.IsNullOrEmpty(listName))
            {
                ErrorMessage = "A word list name must be provided.";
                return false;
            }

            if (string.IsNullOrEmpty(fileName))
            {
                ErrorMessage = "A filename must be provided.";
                return false;
            }

            WordPredictionFileOperations.SaveWordListToFile(fileName, listName, ref _predictionNode);
            return true;
        }

        public void UnloadAllWordLists()
        {
            _predictionNode.UnloadWordList(string.Empty);
            // The cached list results and enumerators are dropped, so NextWordListKeyWord and
            // NextRelatedWord return empty until a new First call.
            _wordListSearchResults = null;
            _wordListSearchIterator = null;
            _wordListRelatedWordsSearchResults = null;
            _wordListRelatedWordsSearchIterator = null;
        }

        public void UnloadFromMemory()
        {
            // Resets both tries and drops every stored result and enumerator, so every Next call
            // returns empty afterwards.
            _predictionNode.Reset();
            _phoneticMapNode.Reset();
            _wordSearchResults = null;
            _wordSearchIterator = null;
            _wordPairsSearchResults = null;
            _wordPairsSearchIterator = null;
            _wordListSearchResults = null;
            _wordListSearchIterator = null;
            _wordListRelatedWordsSearchResults = null;
            _wordListRelatedWordsSearchIterator = null;
        }

        public bool UnloadPhoneticMap()
        {
            _phoneticMapNode.Reset();

            // Count() here is LINQ over the root's enumerator, which yields the direct children
            // left after Reset.
            return _phoneticMapNode.Count() == 0;
        }

        public void UnloadWordList(string listName)
        {
            _predictionNode.UnloadWordList(listName);
            _wordListSearchResults = null;
            _wordListSearchIterator = null;
            _wordListRelatedWordsSearchResults = null;
            _wordListRelatedWordsSearchIterator = null;
        }

        public void DeleteWord(string word)
        {
            if (string.IsNullOrEmpty(word))
                return;

            _predictionNode.DeleteWord(word);
        }

        public IList<string> GetAllLoadedWords()
        {
            return _predictionNode.GetAllLoadedWords().Keys.ToList();
        }

        public bool WordListContainsWord(string listName, string testWord)
        {
            if (string.IsNullOrEmpty(listName))
                throw new ArgumentException("A word list name must be provided.");

            if (string.IsNullOrEmpty(testWord))
                return false;

            return _predictionNode.WordListContainsWord(testWord, listName);
        }

        public void AddEntryToWordList(string listName, string keyWord, string description, string relatedWords, bool addToPredictor)
        {
            if (string.IsNullOrEmpty(listName) || string.IsNullOrEmpty(keyWord))
                return;

            // relatedWords is split on commas without trimming, so "a, b" passes " b". An empty
            // string gives one empty entry, and null throws NullReferenceException.
            List<string> wordsList = relatedWords.Split(',').ToList();

            _predictionNode.AddAssociatedWords(keyWord, description, wordsList, listName, addToPredictor);
        }

        public void RemoveEntryFromWordList(string listName, string keyWord)
        {
            if (string.IsNullOrEmpty(listName) || string.IsNullOrEmpty(keyWord))
                return;

            _predictionNode.DeleteWordFromWordList(keyWord, listName);
        }

        #endregion Operations
    }
}
