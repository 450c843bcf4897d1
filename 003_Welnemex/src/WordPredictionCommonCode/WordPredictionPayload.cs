/*
 * Holds what the predictor knows about one word: its frequency and flags, the word lists it
 * belongs to, per-list definitions and related words keyed by list name, and counts of words
 * paired with it. Each collection is created on first access, so the getters never return null.
 * Adding a list name, related word or pair ignores duplicates, and RemoveFromWordList drops a
 * list's membership, definition and related words together.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Welnemex.WordPredictionCommonCode
{
    public class WordPredictionPayload
    {
        private List<string> _wordListNames;
        internal List<string> WordListNames
        {
            get
            {
                if (_wordListNames == null)
                {
                    _wordListNames = new List<string>();
                }
                return _wordListNames;
            }
        }
        
        public int WordFrequency { get; set; }
        public bool AddedToday { get; set; }
        public bool AddedFromWordList { get; set; }

        /// <summary>
        /// Related words per word list name; a key is created only by AddRelatedWord, which also
        /// adds a word, and removed by RemoveFromWordList.
        /// </summary>
        private Dictionary<string, List<string>> _relatedWords; //20.0.0
        private Dictionary<string, List<string>> RelatedWords
        {
            get
            {
                if (_relatedWords == null)
                {
                    _relatedWords = new Dictionary<string, List<string>>();
                }
                return _relatedWords;
            }
        }

        /// <summary>
        /// One definition per word list name, so the same word can be described differently in each
        /// list.
        /// </summary>
        private Dictionary<string, string> _definitions; //20.0.0
        private Dictionary<string, string> Definitions
        {
            get
            {
                if (_definitions == null)
                {
                    _definitions = new Dictionary<string, string>();
                }
                return _definitions;
            }
        }

        /// <summary>
        /// Count for each word paired with this one, keyed by the trimmed paired word.
        /// </summary>
        private Dictionary<string, int> _wordPairs;  //20.0.0
        public Dictionary<string, int> WordPairs
        {
            get
            {
                if (_wordPairs == null)
                {
                    _wordPairs = new Dictionary<string, int>();
                }
                return _wordPairs;
            }
        }

        /// <summary>
        /// True once AddRelatedWord has run for some list that has not since been removed.
        /// </summary>
        public bool HasRelatedWords => RelatedWords.Keys.Count > 0; //20.0.0
                
        public void AddToWordList(string wordList)
        {
            if (!WordListNames.Contains(wordList))
            {
                WordListNames.Add(wordList);
            }
        }

        /// <summary>
        /// Clears every trace of the list in this payload; a list it was never in changes nothing.
        /// </summary>
        public void RemoveFromWordList(string wordList)
        {
            if (WordListNames.Contains(wordList))
            {
                WordListNames.Remove(wordList);
            }

            if (Definitions.ContainsKey(wordList))
            {
                Definitions.Remove(wordList);
            }

            if (RelatedWords.ContainsKey(wordList))
            {
                RelatedWords.Remove(wordList);
            }
        }

        public void AddRelatedWord(string wordList, string word)  //20.0.0
        {
            // Trimmed before the duplicate check, so " a" and "a" count as one word; the check is
            // case-sensitive.
            word = word.Trim();
            if (!RelatedWords.ContainsKey(wordList)) 
            {
                RelatedWords.Add(wordList, new List<string>());
            }

            if (!RelatedWords[wordList].Contains(word))
            {
                RelatedWords[wordList].Add(word);
            }
        }

        /// <summary>
        /// Returns the stored list itself, so changes to it change this payload; a missing list
        /// gives a new empty list that is not stored.
        /// </summary>
        public List<string> GetRelatedWords(string wordList) //20.0.0
        {
            if (!RelatedWords.ContainsKey(wordList))
            {
                return new List<string>();
            }
            return RelatedWords[wordList];
        }

        public void SetDefinition(string wordList, string definition)
        {
            if (!Definitions.ContainsKey(wordList))
            {
                Definitions.Add(wordList, definition);
            }
            else
            {
                Definitions[wordList] = definition;
            }
        }

        public string GetDefinition(string wordList)  //20.0.0
        {
            if (!Definitions.ContainsKey(wordList))
            {
                return string.Empty;
            }
            return Definitions[wordList];
        }

        /// <summary>
        /// A frequency of 0 means one more occurrence, while any other value replaces the stored
        /// count.
        /// </summary>
        public void AddWordPair(string word, int frequency)
        {
            word = word.Trim();

            if (WordPairs.ContainsKey(word))
            {
                if (frequency == 0)
                {
                    // An existing count of 4 with frequency 0 becomes 5; a new word with frequency
                    // 0 starts at 1.
                    frequency = WordPairs[word] + 1;
                }

                WordPairs[word] = frequency;
            }
            else
            {
                if (frequency == 0)
                {
                    frequency = 1;
                }

                WordPairs.Add(word, frequency);
            }

        }

        /// <summary>
        /// Examines this word's list of paired words and returns them, sorted such that the most-frequently
        /// paired words occur at the top of the list.
        /// </summary>
        public IDictionary<string, int> GetPairedWords()
        {
            Dictionary<string, int> returnVal = new Dictionary<string, int>();
            // The second sort is stable, so pairs with equal counts stay in key order: {b:2, a:2,
            // c:5} yields c, a, b.
            returnVal.AddRange(WordPairs.OrderBy(y => y.Key).OrderByDescending(x => x.Value));

            return returnVal;
        }


    }
}
