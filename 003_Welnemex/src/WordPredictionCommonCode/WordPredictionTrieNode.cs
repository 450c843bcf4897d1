/*
 * Stores words in a character trie: each node keeps its children keyed by letter, and a non-null
 * Payload marks the end of a stored word, so exact lookups walk the spelling from the root
 * case-sensitively. Words come from prediction use (AddWord and AddWordPair clear
 * AddedFromWordList) or from named word lists (AddAssociatedWords). Unloading a list deletes only
 * words that no list holds and that prediction does not use. Prefix searches try each typed
 * character as given, lower-cased and upper-cased, then EnumerateAllWords collects the filtered
 * words below. New words without a frequency get a cached default, and parent links let DeleteWord
 * prune empty branches.
 */
#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;

#endregion

// ReSharper disable once CheckNamespace
namespace Welnemex.WordPredictionCommonCode
{
    /// <summary>
    /// Any node, the root included, can hold a Payload; a root built with the parameterless
    /// constructor keeps Letter '\0' and a null _parent.
    /// </summary>
    public class WordPredictionTrieNode : IEnumerable<KeyValuePair<char, WordPredictionTrieNode>>
    {
        public WordPredictionTrieNode()
        {
        }

        public WordPredictionTrieNode(char letter)
        {
            Letter = letter;
        }

        /// <summary>
        /// Children keyed by the exact character, so 'a' and 'A' start separate branches.
        /// </summary>
        private readonly Dictionary<char, WordPredictionTrieNode> _nextLevel = new Dictionary<char, WordPredictionTrieNode>();

        /// <summary>
        /// Set only when FindOrInjectNode creates a node; DeleteWord follows it upward. Children
        /// stored through the char indexer get no parent link.
        /// </summary>
        private WordPredictionTrieNode _parent;
        /// <summary>
        /// Cache for CalculateDefaultWordFrequency; 0 means not yet computed, so a trie with no
        /// positive frequencies recomputes it on every call.
        /// </summary>
        private int _defaultWordFrequency;

        public char Letter { get; private set; }

        public int NextLevelCount
        {
            get { return _nextLevel.Count; }
        }

        /// <summary>
        /// The getter returns null for a missing child instead of throwing; the setter adds or
        /// replaces the child under c.
        /// </summary>
        public WordPredictionTrieNode this[char c]
        {
            get
            {
                WordPredictionTrieNode node;

                return _nextLevel.TryGetValue(c, out node) ? node : null;
            }

            set
            {
                if (_nextLevel.ContainsKey(c))
                {
                    _nextLevel[c] = value;
                }
                else
                {
                    _nextLevel.Add(c, value);
                }
            }
        }

        /// <summary>
        /// Walks one character at a time and returns null as soon as a character has no child; an
        /// empty string returns this node. Matching is exact, so "Cat" does not find "cat".
        /// </summary>
        public WordPredictionTrieNode this[string s]
        {
            get
            {
                var node = this;

                foreach (var c in s)
                {
                    node = node[c];
                    if (node == null)
                    {
                        break;
                    }
                }

                return node;
            }
        }

        public WordPredictionPayload Payload { get; set; }

        public bool HasWordPairs
        {
            get { return Payload != null && Payload.WordPairs != null; }
        }

        public bool HasRelatedWords
        {
            get
            {
                if (Payload == null)
                {
                    return false;
                }

                return Payload.HasRelatedWords;
            }
        }

        /// <summary>
        /// Yields only the direct children as letter/node pairs, not the words stored below them.
        /// </summary>
        public IEnumerator<KeyValuePair<char, WordPredictionTrieNode>> GetEnumerator()
        {
            return _nextLevel.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Selects which payloads EnumerateAllWords collects; SingleWords and LoadedWords apply the
        /// same test.
        /// </summary>
        internal enum WordEnumerationFilter
        {
            None,
            SingleWords,
            WordPairs,
            LoadedWords,
            WordList,
            AnyWordList,
        }

        /// <summary>
        /// Creates each missing child with its letter and a parent link, then returns the last node
        /// reached. It returns a node for any non-null word, and an empty word returns this node.
        /// </summary>
        private WordPredictionTrieNode FindOrInjectNode(string word)
        {
            var node = this;
            foreach (var c in word)
            {
                if (node[c] == null)
                {
                    node[c] = new WordPredictionTrieNode(c)
                    {
                        _parent = node
                    };
                }
                node = node[c];
            }
            return node;
        }

        /// <summary>
        /// Depth-first: adds this node's payload under prefix if the filter accepts it, then
        /// recurses into each child with that child's letter appended. Each node has a single path,
        /// so keys are unique within one walk, but results.Add throws if the caller's dictionary
        /// already holds one of them.
        /// </summary>
        private void EnumerateAllWords(string prefix, ref IDictionary<string, WordPredictionPayload> results, WordEnumerationFilter filter = WordEnumerationFilter.None, string wordListName = "")
        {
            if (Payload != null)
            {
                switch (filter)
                {
                    // Prediction words only: not from a list and with positive frequency.
                    case WordEnumerationFilter.SingleWords:
                        if (!Payload.AddedFromWordList && Payload.WordFrequency > 0)
                        {
                            results.Add(prefix, Payload);
                        }
                        break;

                    case WordEnumerationFilter.WordPairs:
                        // Same test as SingleWords, plus at least one stored pair.
                        if (!Payload.AddedFromWordList && Payload.WordFrequency > 0 && Payload.WordPairs.Count > 0)
                        {
                            results.Add(prefix, Payload);
                        }
                        break;

                    case WordEnumerationFilter.WordList:
                        // Matches the list name ignoring case; an empty name matches nothing.
                        if (!String.IsNullOrEmpty(wordListName) && Payload.WordListNames.Contains(wordListName, StringComparer.InvariantCultureIgnoreCase))
                        {
                            results.Add(prefix, Payload);
                        }
                        break;

                    case WordEnumerationFilter.AnyWordList:
                        // Any word that belongs to at least one list, whatever its frequency.
                        if (Payload.WordListNames.Count > 0)
                        {
                            results.Add(prefix, Payload);
                        }
                        break;

                    case WordEnumerationFilter.LoadedWords:
                        if (!Payload.AddedFromWordList && Payload.WordFrequency > 0)
                        {
                            results.Add(prefix, Payload);
                        }
                        break;

                    default:
                        // Any word with positive frequency, from a list or not; list words added
                        // with addToPredictor false have frequency 0 and are left out.
                        if (Payload.WordFrequency > 0)
                        {
                            results.Add(prefix, Payload);
                        }
                        break;
                }
            }

            // The keys are copied before sorting. Sorting by char.ToLower places the 'a' and 'A'
            // subtrees next to each other.
            foreach (var ltr in _nextLevel.Keys.ToList().OrderBy(x => char.ToLower(x)).ToList())
            {
                var node = _nextLevel[ltr];
                node.EnumerateAllWords(prefix + node.Letter, ref results, filter, wordListName);
            }
        }

        /// <summary>
        /// Default frequency is the mean plus the rounded population standard deviation of all
        /// positive frequencies below this node. It is computed once and kept while it is nonzero.
        /// Example: 2, 4 and 9 give mean 5, variance 26/3 ≈ 8.67, deviation ≈ 2.94 rounded to 3, so
        /// the default is 8. With 1 and 2, mean 1.5 plus 0.5 rounded away from zero to 1 gives 2.5,
        /// which the int cast truncates to 2.
        /// </summary>
        private int CalculateDefaultWordFrequency()
        {
            if (_defaultWordFrequency == 0)
            {
                IDictionary<string, WordPredictionPayload> wordFrequencies = new Dictionary<string, WordPredictionPayload>();
                EnumerateAllWords(string.Empty, ref wordFrequencies, WordEnumerationFilter.None);

                var freqEnumerable = wordFrequencies.Values.Where(x => x.WordFrequency != 0).Select(x => x.WordFrequency);
                var freqCount = freqEnumerable.Count();
                if (freqCount > 0)
                {
                    var freqSum = freqEnumerable.Sum(x => x);
                    var mean = Decimal.Divide(freqSum, freqCount);
                    var stdDev = (decimal)Math.Round(Math.Sqrt(freqEnumerable.Select(x => Math.Pow((double)(x - mean), 2)).Sum(x => x) / freqCount), MidpointRounding.AwayFromZero);

                    _defaultWordFrequency = (int)(mean + stdDev);
                }
            }

            return _defaultWordFrequency;
        }

        /// <summary>
        /// Follows up to three branches per character: the character as typed, then its lower-case
        /// and upper-case forms, each only when it differs. The prefix is built from the branch
        /// taken, so result keys keep the stored casing. Example: "th" reaches both "The…" and
        /// "the…" words. Once the suffix is used up, every filtered word below is added.
        /// </summary>
        private void GetMatchingWords(string suffix, string prefix, WordEnumerationFilter filter, string wordListName, ref IDictionary<string, WordPredictionPayload> results)
        {
            if (suffix.Length == 0)
            {
                EnumerateAllWords(prefix, ref results, filter, wordListName);
                return;
            }

            var sufChar = suffix.Substring(0, 1);
            var sufCharLower = sufChar.ToLower();
            var sufCharUpper = sufChar.ToUpper();

            var remainingSuffix = suffix.Substring(1);
            if (_nextLevel.ContainsKey(sufChar[0]))
            {
                _nextLevel[sufChar[0]].GetMatchingWords(remainingSuffix, prefix + sufChar, filter, wordListName, ref results);
            }

            if (!sufCharLower.Equals(sufChar) && _nextLevel.ContainsKey(sufCharLower[0]))
            {
                _nextLevel[sufCharLower[0]].GetMatchingWords(remainingSuffix, prefix + sufCharLower, filter, wordListName, ref results);
            }

            if (!sufCharUpper.Equals(sufChar) && _nextLevel.ContainsKey(sufCharUpper[0]))
            {
                _nextLevel[sufCharUpper[0]].GetMatchingWords(remainingSuffix, prefix + sufCharUpper, filter, wordListName, ref results);
            }
        }

        /// <summary>
        /// OrderBy is stable, so each later sort becomes the primary key. The final order is
        /// AddedToday first, then higher WordFrequency, then key ignoring case. Example: a word
        /// added today with frequency 1 comes before an older word with frequency 50.
        /// </summary>
        private static IOrderedEnumerable<KeyValuePair<string, WordPredictionPayload>> OrderResults(IDictionary<string, WordPredictionPayload> results)
        {
            return results.OrderBy(x => x.Key.ToUpper()).OrderByDescending(y => y.Value.WordFrequency).OrderByDescending(z => z.Value.AddedToday);
        }

        /// <summary>
        /// Clears the subtree depth-first, resetting each child before this node's child table is
        /// emptied. The cached default is cleared too, so the next new word recomputes it.
        /// </summary>
        public void Reset()
        {
            _defaultWordFrequency = 0;
            _parent = null;
            Letter = '\0';
            Payload = null;
            foreach (var node in _nextLevel.Values)
            {
                node.Reset();
            }
            _nextLevel.Clear();
        }

        /// <summary>
        /// Recomputes the statistics behind CalculateDefaultWordFrequency without caching and
        /// guards the empty case. Its defaultWeight can differ from the cached value once
        /// frequencies change.
        /// </summary>
        public string GetPayloadStats()
        {
            IDictionary<string, WordPredictionPayload> wordFrequencies = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref wordFrequencies, WordEnumerationFilter.None);

            var freqEnumerable = wordFrequencies.Values.Where(x => x.WordFrequency != 0).Select(x => x.WordFrequency);
            var freqCount = freqEnumerable.Count();
            var freqSum = freqEnumerable.Sum(x => x);
            // With no non-zero frequencies freqCount is 0, and the mean and deviation are 0.
            var freqMean = freqCount == 0 ? 0 : Decimal.Divide(freqSum, freqCount);
            var freqEnumerableModSum = freqEnumerable.Select(x => Math.Pow((double)(x - freqMean), 2)).Sum(x => x);
            var freqEnumerableSumMod = freqCount == 0 ? 0 : freqEnumerableModSum / freqCount;
            var stdDev = (decimal)Math.Round(Math.Sqrt(freqEnumerableSumMod), MidpointRounding.AwayFromZero);
            var defaultWordFrequency = (int)(freqMean + stdDev);

            return String.Format("Count: {1} Sum: {2} Mean: {3:0.000} ModSum: {4:0.000} ModMean: {5:0.000} StdDev: {6:0.000} defaultWeight: {7}",
                                    Environment.NewLine, freqCount, freqSum, freqMean, freqEnumerableModSum, freqEnumerableSumMod, stdDev, defaultWordFrequency);
        }

        /// <summary>
        /// A null or empty name removes every word list; otherwise only the named one, ignoring
        /// case.
        /// </summary>
        public void UnloadWordList(string wordListName)
        {
            // The collected payloads are the trie's own objects, so editing their WordListNames
            // changes the trie.
            IDictionary<string, WordPredictionPayload> wordFrequencies = new Dictionary<string, WordPredictionPayload>();
            var filter = string.IsNullOrEmpty(wordListName) ? WordEnumerationFilter.AnyWordList : WordEnumerationFilter.WordList;
            EnumerateAllWords(string.Empty, ref wordFrequencies, filter, wordListName);

            foreach (var word in wordFrequencies.Keys)
            {
                if (string.IsNullOrEmpty(wordListName))
                {
                    wordFrequencies[word].WordListNames.Clear();
                }
                else
                {
                    wordFrequencies[word].WordListNames.RemoveAll(x => x.Equals(wordListName, StringComparison.InvariantCultureIgnoreCase));
                }

                // Deletion needs both conditions: no list names left, and the word either came
                // from a list or has no positive frequency.
                if (wordFrequencies[word].AddedFromWordList || wordFrequencies[word].WordFrequency <= 0)
                {
                    if (wordFrequencies[word].WordListNames.Count == 0)
                    {
                        DeleteWord(word);
                    }
                }
            }
        }

        /// <summary>
        /// Records one use: a new word gets the default frequency, an existing word gains 1, and
        /// the word is marked as added today.
        /// </summary>
        public void AddWord(string word)
        {
            AddWord(word, 0, true);
        }

        /// <summary>
        /// A zero frequency means "derive it". A new word takes the default; if that is also 0, or
        /// the word already existed, the payload's current frequency plus one is used. Example: an
        /// existing word at 5 becomes 6. A nonzero argument replaces the stored value, and every
        /// call overwrites AddedToday.
        /// </summary>
        public void AddWord(string word, int frequency, bool addedToday = false)
        {
            if (String.IsNullOrEmpty(word))
            {
                return;
            }

            // A word of only spaces trims to empty, so FindOrInjectNode returns this node and the
            // payload is stored on it.
            word = word.Trim();

            var node = FindOrInjectNode(word);
            if (node == null)
            {
                throw new InvalidDataException("AddWord - Failed to find or inject trie word node.");
            }

            // Only a brand-new payload can take the default frequency.
            if (node.Payload == null)
            {
                node.Payload = new WordPredictionPayload();

                if (frequency == 0)
                {
                    frequency = CalculateDefaultWordFrequency();
                }
            }

            if (frequency == 0)
            {
                frequency = node.Payload.WordFrequency + 1;
            }

            node.Payload.AddedToday = addedToday;
            node.Payload.WordFrequency = frequency;
            // A word from a list becomes a prediction word here, so unloading its lists keeps it.
            node.Payload.AddedFromWordList = false;
        }

        /// <summary>
        /// Records the word under wordListName with a trimmed definition and trimmed related words.
        /// Only a new payload gets AddedFromWordList and a frequency: the default (at least 1) when
        /// addToPredictor is true, otherwise 0, which keeps it out of predictions. An existing word
        /// keeps its frequency and flags.
        /// </summary>
        public void AddAssociatedWords(string word, string definition, List<string> associatedWords, string wordListName, bool addToPredictor)
        {
            if (String.IsNullOrEmpty(word))
            {
                return;
            }

            word = word.Trim();

            var node = FindOrInjectNode(word);
            if (node == null)
            {
                throw new InvalidDataException("AddAssociatedWord - Failed to find or inject trie word node.");
            }

            if (node.Payload == null)
            {
                node.Payload = new WordPredictionPayload()
                {
                    AddedFromWordList = true,
                    WordFrequency = addToPredictor ? ((CalculateDefaultWordFrequency() == 0) ? 1 : CalculateDefaultWordFrequency()) : 0
                };
            }

            // This check compares names exactly, while the enumeration filters ignore case, so
            // names differing only in case can both be recorded.
            if (!node.Payload.WordListNames.Contains(wordListName))
            {
                node.Payload.WordListNames.Add(wordListName);
            }

            node.Payload.SetDefinition(wordListName, (string.IsNullOrEmpty(definition) ? string.Empty : definition.Trim()));

            if (associatedWords != null)
            {
                foreach (var associatedWord in associatedWords)
                {
                    node.Payload.AddRelatedWord(wordListName, associatedWord.Trim());
                }
            }
        }

        /// <summary>
        /// Ensures the first word exists, giving a new one the default frequency, and marks it as a
        /// prediction word. It then passes the pair and frequency to the payload. The word is
        /// trimmed, but pairedWord is passed as given.
        /// </summary>
        public void AddWordPair(string word, string pairedWord, int frequency)
        {
            if (String.IsNullOrEmpty(word) || String.IsNullOrEmpty(pairedWord))
            {
                return;
            }

            word = word.Trim();

            var node = FindOrInjectNode(word);
            if (node == null)
            {
                throw new InvalidDataException("AddWordPair - Failed to find or inject trie word node.");
            }

            if (node.Payload == null)
            {
                node.Payload = new WordPredictionPayload { WordFrequency = CalculateDefaultWordFrequency() };
            }

            node.Payload.AddedFromWordList = false;
            node.Payload.AddWordPair(pairedWord, frequency);
        }

        /// <summary>
        /// Acts only on a word whose exact spelling has a payload. A node with children just loses
        /// its payload. A leaf also prunes upward, clearing each ancestor's child table while that
        /// ancestor has exactly one child and that child ends no word. Example: in a trie holding
        /// only "cat", deleting it clears the tables of 'a', 'c' and the root.
        /// </summary>
        public void DeleteWord(string word)
        {
            if (String.IsNullOrEmpty(word))
            {
                return;
            }

            var node = this[word];
            if (node != null && node.Payload != null)
            {
                node.Payload = null;

                if (node.NextLevelCount == 0)
                {
                    for (var aNode = node._parent; aNode != null; aNode = aNode._parent)
                    {
                        if (aNode.NextLevelCount != 1)
                        {
                            break;
                        }

                        // Stops where the single child ends another word. Example: deleting "cat"
                        // when "ca" exists drops 't' but keeps 'a'.
                        if (aNode._nextLevel.First().Value.Payload != null)
                        {
                            break;
                        }

                        aNode._nextLevel.Clear();
                    }
                }
            }
        }

        public void DeleteWordFromWordList(string word, string wordListName)
        {
            if (String.IsNullOrEmpty(word) || String.IsNullOrEmpty(wordListName))
            {
                return;
            }

            // Exact-case lookup, as in DeleteWord.
            var node = this[word];
            if (node != null && node.Payload != null)
            {
                node.Payload.RemoveFromWordList(wordListName);
                // As in UnloadWordList, a word used in prediction that did not come from a list
                // stays.
                if (node.Payload.WordListNames.Count == 0 && (node.Payload.AddedFromWordList || node.Payload.WordFrequency <= 0))
                {
                    DeleteWord(word);
                }
            }
        }

        /// <summary>
        /// An empty word2 sets the single word through AddWord, where 0 still means derive it;
        /// otherwise it sets the frequency of the pair on word1.
        /// </summary>
        public void SetWordFrequency(string word1, string word2, int frequency)
        {
            if (String.IsNullOrEmpty(word1))
            {
                return;
            }

            if (String.IsNullOrEmpty(word2))
            {
                AddWord(word1, frequency);
            }
            else
            {
                AddWordPair(word1, word2, frequency);
            }
        }

        /// <summary>
        /// Adds every word starting with word, each character matched in either case, in
        /// OrderResults order. Keys already in results are kept, not overwritten. An empty word
        /// adds nothing.
        /// </summary>
        public void GetMatchingWords(string word, ref IDictionary<string, WordPredictionPayload> results)
        {
            if (String.IsNullOrEmpty(word))
            {
                return;
            }

            IDictionary<string, WordPredictionPayload> tmpRes = new Dictionary<string, WordPredictionPayload>();
            GetMatchingWords(word, string.Empty, WordEnumerationFilter.None, string.Empty, ref tmpRes);

            results.AddRange(OrderResults(tmpRes));
        }

        /// <summary>
        /// Finds words starting with word that have pairs, then keeps only spellings equal to word
        /// ignoring case. One spelling clears results and stores that entry. Several are merged
        /// into one new payload under the lower-cased word, and none leaves results alone. Example:
        /// "The" and "the" with pairs give one entry "the".
        /// </summary>
        public void GetMatchingWordPairs(string word, ref IDictionary<string, WordPredictionPayload> results)
        {
            if (String.IsNullOrEmpty(word))
            {
                return;
            }

            IDictionary<string, WordPredictionPayload> tmpRes = new Dictionary<string, WordPredictionPayload>();
            GetMatchingWords(word, string.Empty, WordEnumerationFilter.WordPairs, string.Empty, ref tmpRes);

            if (tmpRes.Count == 0)
            {
                return;
            }

            var enumerable = OrderResults(tmpRes).Where(x => x.Key.Equals(word, StringComparison.OrdinalIgnoreCase));
            int spellingCount = enumerable.Count();
            if (spellingCount == 1)
            {
                results.Clear();
                results.AddRange(enumerable);
            }
            else if (spellingCount > 1)
            {
                // The merged payload receives only the pairs; no frequency or list data is copied.
                var payload = new WordPredictionPayload();
                foreach (var pair in enumerable)
                {
                    foreach (var wordPair in pair.Value.WordPairs)
                    {
                        payload.AddWordPair(wordPair.Key, wordPair.Value);
                    }
                }

                results.Add(word.ToLower(), payload);
            }
        }

        /// <summary>
        /// Exact-case lookup. Empty inputs, an unknown word or a node without a payload give an
        /// empty string.
        /// </summary>
        public string GetMatchingWordListWordDescription(string word, string wordListName)
        {
            if (String.IsNullOrEmpty(word) || String.IsNullOrEmpty(wordListName))
            {
                return string.Empty;
            }

            var node = this[word];
            if (node == null || node.Payload == null)
            {
                return string.Empty;
            }

            return node.Payload.GetDefinition(wordListName);
        }

        /// <summary>
        /// Same lookup rules as the description, returning a new empty list on a miss.
        /// </summary>
        public IList<string> GetMatchingWordListWordRelatedWords(string word, string wordListName)
        {
            if (String.IsNullOrEmpty(word) || String.IsNullOrEmpty(wordListName))
            {
                return new List<string>();
            }

            var node = this[word];
            if (node == null || node.Payload == null)
            {
                return new List<string>();
            }

            return node.Payload.GetRelatedWords(wordListName);
        }

        /// <summary>
        /// Counts prediction words only (not from a list, positive frequency) and walks the whole
        /// subtree on each call.
        /// </summary>
        public int LoadedWordsCount()
        {
            IDictionary<string, WordPredictionPayload> retRes = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref retRes, WordEnumerationFilter.LoadedWords);

            return retRes.Count;
        }

        public bool WordListContainsWord(string word, string wordListName)
        {
            if (String.IsNullOrEmpty(wordListName) || String.IsNullOrEmpty(word))
            {
                return false;
            }

            var node = this[word];
            if (node == null || node.Payload == null)
            {
                return false;
            }

            // The name match is exact here, while GetWordListWords ignores case.
            return node.Payload.WordListNames.Contains(wordListName);
        }

        /// <summary>
        /// The dictionary is new, but its payloads are the trie's own objects, so changing them
        /// changes the trie.
        /// </summary>
        public IDictionary<string, WordPredictionPayload> GetWordFrequencies()
        {
            IDictionary<string, WordPredictionPayload> wordFrequencies = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref wordFrequencies, WordEnumerationFilter.SingleWords);

            return wordFrequencies;
        }

        public IDictionary<string, WordPredictionPayload> GetWordPairs()
        {
            IDictionary<string, WordPredictionPayload> wordPairs = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref wordPairs, WordEnumerationFilter.WordPairs);

            return wordPairs;
        }

        /// <summary>
        /// An empty wordListName yields an empty dictionary.
        /// </summary>
        public IDictionary<string, WordPredictionPayload> GetWordListWords(string wordListName)
        {
            IDictionary<string, WordPredictionPayload> wordListResults = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref wordListResults, WordEnumerationFilter.WordList, wordListName);

            return wordListResults;
        }

        /// <summary>
        /// Same selection as GetWordFrequencies.
        /// </summary>
        public IDictionary<string, WordPredictionPayload> GetAllLoadedWords()
        {
            IDictionary<string, WordPredictionPayload> results = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref results, WordEnumerationFilter.LoadedWords);

            return results;
        }

        /// <summary>
        /// Includes list words with positive frequency; list-only words with frequency 0 are left
        /// out.
        /// </summary>
        public IDictionary<string, WordPredictionPayload> GetAllWords()
        {
            IDictionary<string, WordPredictionPayload> results = new Dictionary<string, WordPredictionPayload>();
            EnumerateAllWords(string.Empty, ref results, WordEnumerationFilter.None);

            return results;
        }
    }
}
