/*
 * Static helpers that move data between files and the in-memory trie nodes. Each loader reads a
 * whole file through a data class and then hands every item to the node. Each saver collects words
 * from the node, builds items and passes them to a data class to write. The word list methods pass
 * a list name so that definitions and related words, which WordPredictionPayload keeps per list,
 * are written and read for that list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Welnemex.WordPredictionCommonCode
{
    public static class WordPredictionFileOperations
    {
        public static void LoadWordFrequenciesFromFile(string fileName, ref WordPredictionTrieNode node)
        {
            WordFrequencyData data = new WordFrequencyData();
            data.LoadFromFile(fileName);

            // Iterate the data items to either add to our node as words or pair dependent combinations.
            foreach (WordFrequencyItem item in data.Data)
            {
                // An item with no paired word carries a single word's frequency; otherwise the
                // frequency belongs to the pair of Word and PairedWord.
                if (string.IsNullOrEmpty(item.PairedWord))
                {
                    node.AddWord(item.Word, item.Frequency, false);
                }
                else
                {
                    //Add the pair.
                    node.AddWordPair(item.Word, item.PairedWord, item.Frequency);
                }
            }
        }

        public static void LoadWordListFromFile(string fileName, string wordListName, bool addToPredictor, ref WordPredictionTrieNode node)
        {
            WordListData data = new WordListData();
            data.LoadFromFile(fileName);

            // 20.0.0
            foreach (WordListItem thisitem in data.Data)
            {
                // Each entry goes to the node with its description and associated words under
                // wordListName; addToPredictor is passed through unchanged.
                node.AddAssociatedWords(thisitem.Word, thisitem.Description, thisitem.AssociatedWords,
                                            wordListName, addToPredictor);
            }
        }

        public static void LoadPhoneticMapFromFile(string fileName, ref PhoneticMapTrieNode node)
        {
            PhoneticMapData data = new PhoneticMapData();
            data.LoadFromFile(fileName);

            foreach (string key in data.Data.Keys)
            {
                // Each key is added with its values copied into a new list by ToList.
                node.AddSubstitueSounds(key, data.Data[key].ToList());
            }
        }

        public static void SaveWordListToFile(string fileName, string wordListName, ref WordPredictionTrieNode node) //20.0.0
        {
            IDictionary<string, WordPredictionPayload> allListWords = node.GetWordListWords(wordListName);      // all the words in this word list (in arbitrary order)
            WordListData data = new WordListData();
            foreach (string key in allListWords.Keys) {
                WordListItem savedata = new WordListItem();
                savedata.Word = key;
                // GetDefinition gives an empty string when the word has no definition in this
                // list, so ToString writes no description field.
                savedata.Description = allListWords[key].GetDefinition(wordListName);
                // AddRange copies the payload's list, so the saved item does not share it.
                savedata.AssociatedWords.AddRange(allListWords[key].GetRelatedWords(wordListName));
                data.Data.Add(savedata);
            }
            data.SaveToFile(fileName);
        }

        public static void SaveWordFrequenciesToFile(string fileName, ref WordPredictionTrieNode node)
        {
            //Get the words and pairs from the node.
            IDictionary<string, WordPredictionPayload> collectedWords = node.GetWordFrequencies();
            IDictionary<string, WordPredictionPayload> collectedPairs = node.GetWordPairs();
            WordFrequencyData data = new WordFrequencyData();

            // Single-word items come first, each with the payload's overall WordFrequency.
            foreach (String word in collectedWords.Keys)
            {
                WordFrequencyItem item = new WordFrequencyItem();
                item.Word = word;
                item.Frequency = collectedWords[word].WordFrequency;
                data.Data.Add(item);
            }

            foreach (String word in collectedPairs.Keys)
            {
                //Individual pairs of words have their own frequency
                foreach (String pairedWord in collectedPairs[word].WordPairs.Keys)
                {
                    WordFrequencyItem item = new WordFrequencyItem();
                    item.Word = word;
                    item.PairedWord = pairedWord;
                    item.Frequency = collectedPairs[word].WordPairs[pairedWord];
                    data.Data.Add(item);
                }
            }

            data.SaveToFile(fileName);
        }
    }
}
