/*
 * Loads three data files from the working directory, stops with the engine's error message when
 * any load fails, then prints predictions.
 */
using System;
using Welnemex.WordPredictionEngine;

// Loads the small files beside this example and prints the predictions for a prefix.
class Program
{
    static void Main(string[] args)
    {
        string prefix = args.Length > 0 ? args[0] : "th";
        var engine = new WordPredictionEngine();
        // || stops at the first load that returns false, so ErrorMessage describes that load and
        // the later files are never loaded.
        if (!engine.LoadWordFrequencies("words.txt") || !engine.LoadWordList("animals", "animals.txt", true) || !engine.LoadPhoneticMap("phonetic.txt"))
        {
            Console.WriteLine(engine.ErrorMessage);
            return;
        }
        Console.WriteLine("Predictions for '{0}':", prefix);
        // NextSingleWord takes no prefix, so it continues from the state FirstSingleWord set. The
        // loop ends at the first null or empty word.
        for (string word = engine.FirstSingleWord(prefix); !string.IsNullOrEmpty(word); word = engine.NextSingleWord())
            Console.WriteLine("  {0} ({1})", word, engine.GetSingleWordFrequency(word));
        Console.WriteLine("After 'the': {0}", engine.FirstWordPair("the", string.Empty));
        engine.GetWordDescription("animals", "cat", out string description);
        Console.WriteLine("cat: {0}; related: {1}", description, engine.FirstRelatedWord("animals", "cat"));
    }
}
