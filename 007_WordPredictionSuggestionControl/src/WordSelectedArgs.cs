/*
 * Event data carrying a chosen word and a definition-found flag.
 */
using System;

namespace WordPredictionSuggestionControl
{
    public class WordSelectedArgs : EventArgs
    {
        public string SelectedWord { get; set; }
        public bool DefinitionFound { get; set; }

        /// <summary>
        /// DefinitionFound starts false here.
        /// </summary>
        public WordSelectedArgs(string word)
        {
            SelectedWord = word;
        }
    }
}
