/*
 * Declares what a word prediction engine exposes: loading and saving frequency data, counting
 * single words and word pairs, named word lists with descriptions and related words, a phonetic
 * map, and general counts and cleanup. The Next… members take no arguments, so any sequence they
 * continue has to be kept inside the engine between calls.
 */
using System.Collections.Generic;
using Welnemex.WordPredictionCommonCode;

namespace Welnemex.WordPredictionEngine
{
    public interface IWordPredictionEngine
    {
        /*
         * BASIC WORD FREQUENCY METHODS
         */
        #region Word Frequencies

        string ErrorMessage { get; }
        bool LoadWordFrequencies(string fileName);
        bool SaveWordFrequencies(string fileName);

        void IncrementSingleWord(string testWord);
        string FirstSingleWord(string testWord);
        string NextSingleWord();
        /// <summary>
        /// Reports frequencies as long, while the trie stores them as int.
        /// </summary>
        long GetSingleWordFrequency(string testWord);
        IList<string> GetAllLoadedWords();

        #endregion
        
        
        /*
         * WORDPAIR METHODS
         */
        #region Word Pairs

        void IncrementWordPair(string testWord, string pairedWord);
        string FirstWordPair(string firstWord, string pairedWord);
        string NextWordPair();

        #endregion


        /*
         * WORDLIST METHODS
         */
        #region Word Lists

        bool LoadWordList(string listName, string fileName, bool addToPredictor, bool forceReload = false);
        bool IsWordListLoaded(string listName);
        bool SaveWordList(string listName, string fileName);
        void UnloadWordList(string listName);
        void UnloadAllWordLists();

        /// <summary>
        /// relatedWords is a single string here, while the trie's AddAssociatedWords takes a list
        /// of words.
        /// </summary>
        void AddEntryToWordList(string listName, string keyWord, string description, string relatedWords, bool addToPredictor);
        void RemoveEntryFromWordList(string listName, string keyWord);
        bool WordListContainsWord(string listName, string testWord);
        /// <summary>
        /// Returns the description through an out parameter alongside the bool result.
        /// </summary>
        bool GetWordDescription(string wordListName, string testWord, out string description);


        string FirstWordListKeyWord(string wordListName);
        string NextWordListKeyWord();
        string FirstRelatedWord(string wordListName, string testWord);
        string NextRelatedWord();

        #endregion


        /*
         * PHONETIC METHODS
         */
        #region Phonetics

        bool LoadPhoneticMap(string fileName);
        bool UnloadPhoneticMap();
        #endregion


        /*
         * GENERAL
         */
        #region General
        void UnloadFromMemory();
        void DeleteWord(string word);
        int WordCount();
        int WordListWordsCount(string wordListName);
        int PhoneticMapCount();
        #endregion

    }
}
