/*
 * Exercises the Welnemex word prediction engine through files written to a scratch folder. It
 * covers loading word frequencies, reading single-word and word-pair predictions, learning new
 * counts, saving and reloading, phonetic maps, and word lists with descriptions and related words.
 * It also checks the lower-level WordFrequencyData and trie node types, and that malformed files
 * are refused with an error message. Predictions are read through First/Next calls that keep a
 * cursor inside the engine, so each Next continues the most recent First.
 */
using Welnemex.WordPredictionEngine;
using Xunit;

namespace CSharpTests
{
    public class WelnemexTests
    {
        /// <summary>
        /// A version-2 file: single words as word, space, count, and pairs as tab-separated first
        /// word, second word, count. Its six words and three pairs make the nine entries that the
        /// round-trip test counts.
        /// </summary>
        const string Words = "[VERSION]\n2\n[SINGLE WORDS]\nthe 120\nthaw 2\nthere 40\nfish 12\nphone 8\nkite 3\n[WORD PAIRS]\nthe\tfish\t5\nkite\tstring\t9\nkite\tsurf\t10\n";

        static WordPredictionEngine Load(TestFolder folder, string words = Words)
        {
            var engine = new WordPredictionEngine();
            // Asserting here makes a load failure show the engine's ErrorMessage, instead of
            // surfacing later as empty predictions.
            Assert.True(engine.LoadWordFrequencies(folder.File("words.txt", words)), engine.ErrorMessage);
            return engine;
        }

        static string[] Predict(WordPredictionEngine engine, string prefix)
        {
            var list = new System.Collections.Generic.List<string>();
            // Reads the cursor until it returns null or empty; NextSingleWord continues the list
            // begun by FirstSingleWord, so the calls are kept in this order.
            for (string w = engine.FirstSingleWord(prefix); !string.IsNullOrEmpty(w); w = engine.NextSingleWord()) list.Add(w);
            return list.ToArray();
        }

        [Fact]
        public void PredictsWordsAndPairsFromLoadedFiles()
        {
            using (var folder = new TestFolder())
            {
                var engine = Load(folder);
                // Prefix th matches the, there and thaw, ordered by their counts of 120, 40 and 2.
                Assert.Equal(new[] { "the", "there", "thaw" }, Predict(engine, "th"));
                Assert.Equal(120, engine.GetSingleWordFrequency("the"));
                // With an empty second argument, the only pair starting with the is returned:
                // fish.
                Assert.Equal("fish", engine.FirstWordPair("the", string.Empty));
                Assert.Empty(Predict(engine, "zz"));
            }
        }

        [Fact]
        public void LearningAPairAddsToItsCountAndRanksItByCount()
        {
            using (var folder = new TestFolder())
            {
                var engine = Load(folder);
                // surf leads because its count of 10 beats string's 9.
                Assert.Equal("surf", engine.FirstWordPair("kite", string.Empty));
                engine.IncrementWordPair("kite", "string");
                engine.IncrementWordPair("kite", "string");
                // Two increments raise string from 9 to 11, past surf's 10, so the order flips and
                // NextWordPair then gives surf.
                Assert.Equal("string", engine.FirstWordPair("kite", string.Empty));
                Assert.Equal("surf", engine.NextWordPair());
                Assert.True(engine.SaveWordFrequencies(folder.File("saved.txt")));
                // The saved file keeps the learnt count of 11 in the same tab-separated pair
                // format.
                Assert.Contains("kite\tstring\t11", System.IO.File.ReadAllText(folder.File("saved.txt")));
            }
        }

        [Fact]
        public void PhoneticMapAddsSoundAlikePredictions()
        {
            using (var folder = new TestFolder())
            {
                var engine = Load(folder);
                // Without a phonetic map, fo matches nothing that is spelt with ph.
                Assert.DoesNotContain("phone", Predict(engine, "fo"));
                // With the tab-separated rule f to ph loaded, phone is expected among the
                // predictions for fo.
                Assert.True(engine.LoadPhoneticMap(folder.File("map.txt", "PhoneticMap file version 3\nf\tph\n")), engine.ErrorMessage);
                Assert.Contains("phone", Predict(engine, "fo"));
            }
        }

        [Fact]
        public void LearnsWordsAndSavesThemForTheNextLoad()
        {
            using (var folder = new TestFolder())
            {
                var engine = Load(folder);
                engine.IncrementSingleWord("zebra");
                // The starting count of a new word is left open; the test only pins that the next
                // increment adds exactly 1.
                long first = engine.GetSingleWordFrequency("zebra");
                Assert.True(first > 0);
                engine.IncrementSingleWord("zebra");
                Assert.Equal(first + 1, engine.GetSingleWordFrequency("zebra"));
                Assert.True(engine.SaveWordFrequencies(folder.File("saved.txt")));
                var reloaded = new WordPredictionEngine();
                Assert.True(reloaded.LoadWordFrequencies(folder.File("saved.txt")), reloaded.ErrorMessage);
                // The reloaded engine can know zebra only from the saved file, so learnt words
                // must be written out.
                Assert.Equal(new[] { "zebra" }, Predict(reloaded, "ze"));
            }
        }

        [Fact]
        public void WordListGivesDescriptionsRelatedWordsAndSurvivesASave()
        {
            using (var folder = new TestFolder())
            {
                var engine = new WordPredictionEngine();
                // A list line is word; description; comma-separated related words, after a version
                // header.
                Assert.True(engine.LoadWordList("animals", folder.File("list.txt", "WordList file version 1\ncat; a small pet; kitten, feline\n"), true), engine.ErrorMessage);
                Assert.True(engine.GetWordDescription("animals", "cat", out string description));
                Assert.Equal("a small pet", description);
                Assert.Equal("kitten", engine.FirstRelatedWord("animals", "cat"));
                Assert.Equal("feline", engine.NextRelatedWord());
                // The description contains a semicolon, the field separator seen in the loaded
                // line, plus a hash and a trailing backslash; after saving and reloading it must
                // come back unchanged.
                engine.AddEntryToWordList("animals", "dog", "a; loyal #1 pet \\", "puppy", true);
                Assert.True(engine.SaveWordList("animals", folder.File("saved.txt")));
                var reloaded = new WordPredictionEngine();
                Assert.True(reloaded.LoadWordList("animals", folder.File("saved.txt"), true), reloaded.ErrorMessage);
                Assert.True(reloaded.GetWordDescription("animals", "dog", out description));
                Assert.Equal("a; loyal #1 pet \\", description);
                Assert.Equal("puppy", reloaded.FirstRelatedWord("animals", "dog"));
            }
        }

        [Fact]
        public void RemovingFromAWordListKeepsWordsInUse()
        {
            using (var folder = new TestFolder())
            {
                var engine = Load(folder);
                Assert.True(engine.LoadWordList("animals", folder.File("list.txt", "WordList file version 1\ndog; a loyal pet\n"), true), engine.ErrorMessage);
                engine.AddEntryToWordList("animals", "fish", "it swims", string.Empty, true);
                engine.RemoveEntryFromWordList("animals", "fish");
                // Removing fish from the list keeps its count of 12 from the frequency file, while
                // dog, known only from the list, stops being predicted.
                Assert.Equal(12, engine.GetSingleWordFrequency("fish"));
                engine.RemoveEntryFromWordList("animals", "dog");
                Assert.Empty(Predict(engine, "do"));
            }
        }

        [Fact]
        public void AFrequencyLineBeforeAnySectionIsNotKept()
        {
            using (var folder = new TestFolder())
            {
                var data = new Welnemex.WordPredictionCommonCode.WordFrequencyData();
                // note 4 is placed after the version number and before any section header; after a
                // save and reload there are still nine entries, so the line was not kept.
                data.LoadFromFile(folder.File("words.txt", Words.Replace("[VERSION]\n2\n", "[VERSION]\n2\nnote 4\n")));
                data.SaveToFile(folder.File("saved.txt"));
                var reloaded = new Welnemex.WordPredictionCommonCode.WordFrequencyData();
                reloaded.LoadFromFile(folder.File("saved.txt"));
                Assert.Equal(9, reloaded.Data.Count);
            }
        }

        [Fact]
        public void PayloadStatsOfAnEmptyTrieAreZero()
        {
            // An empty node's stats begin with a zero count and a zero sum.
            Assert.StartsWith("Count: 0 Sum: 0", new Welnemex.WordPredictionCommonCode.WordPredictionTrieNode().GetPayloadStats());
        }

        [Theory]
        [InlineData("[VERSION]\n3\n[SINGLE WORDS]\nthe 1\n")]
        [InlineData("[SINGLE WORDS]\nthe 1\n")]
        [InlineData("[VERSION]\n2\n[SINGLE WORDS]\nthe\n")]
        [InlineData("[VERSION]\n2\n")]
        public void RejectsBadWordFrequencyFilesWithAMessage(string text)
        {
            using (var folder = new TestFolder())
            {
                var engine = new WordPredictionEngine();
                // The four cases are: version 3, no version section, a word without a count, and
                // no word section at all.
                Assert.False(engine.LoadWordFrequencies(folder.File("bad.txt", text)));
                Assert.StartsWith("Invalid word frequency file", engine.ErrorMessage);
            }
        }

        [Theory]
        [InlineData("list.txt", "cat; pet\n")]
        [InlineData("list.txt", "WordList file version 9\ncat; pet\n")]
        [InlineData("map.txt", "PhoneticMap file version 4\nf\tph\n")]
        [InlineData("map.txt", "PhoneticMap file version 3\nf ph\n")]
        public void RejectsBadWordListAndPhoneticFiles(string name, string text)
        {
            using (var folder = new TestFolder())
            {
                var engine = new WordPredictionEngine();
                // The cases are: a list without a header, list version 9, map version 4, and a map
                // pair separated by a space instead of a tab.
                bool loaded = name == "list.txt" ? engine.LoadWordList("l", folder.File(name, text), true) : engine.LoadPhoneticMap(folder.File(name, text));
                Assert.False(loaded);
                Assert.StartsWith("Invalid", engine.ErrorMessage);
            }
        }
    }
}
