/*
 * Defines reading-mode and reading-unit choices, each tagged with a Description string, and a
 * message that carries text for speech plus a flag marking the last text on a page.
 */
using System;

namespace KePubReaderControl
{
    public enum ReadingMode
    {
        [System.ComponentModel.Description("ReadingMode.SELF_PACED")]
        SELF_PACED,

        [System.ComponentModel.Description("ReadingMode.CONTINUOUS")]
        CONTINUOUS,
        
        [System.ComponentModel.Description("WORD_BY_WORD")]
        WORD_BY_WORD
    }
    public enum ReadingUnit
    {
        [System.ComponentModel.Description("ReadingUnit.WORD")]
        WORD,

        [System.ComponentModel.Description("ReadingUnit.SENTENCE")]
        SENTENCE,

        [System.ComponentModel.Description("ReadingUnit.PARAGRAPH")]
        PARAGRAPH
    }
    public class ReadResponseMessage
    {
        public bool IsLastTextOnPage { get; set; }
        public string StringToSendToTTS { get; set; }

        public override string ToString()
        {
            // Argument 0 is the newline, so the result is two lines: the flag after
            // IsLastTextOnPage, then the text after TextToSendToTTS.
            return String.Format("IsLastTextOnPage: {1}{0}" +
                "TextToSendToTTS: {2}",
                Environment.NewLine,
                IsLastTextOnPage,
                StringToSendToTTS
            );
        }
    }
}
