// Stand-in for the speech engine's interop types (TTSLib.RefereedVoice and the AxTTSLib.AxInsertMarks
// control). Speech is a device: the voice writes what it is asked to say to standard output as
// "[voice] text" and counts as speaking for a time set by the text's length.
using System;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;

namespace TTSLib
{
    public class RefereedVoice
    {
        private readonly Stopwatch _clock = new Stopwatch();
        private TimeSpan _speakingTime;

        public void Speak(string text)
        {
            Console.WriteLine("[voice] " + Regex.Replace(text ?? string.Empty, @"\\mrk=\d+\\", string.Empty));
            _speakingTime = TimeSpan.FromMilliseconds(60 * Regex.Matches(text ?? string.Empty, @"\S+").Count);
            _clock.Restart();
        }

        public bool IsSpeaking()
        {
            return _clock.IsRunning && _clock.Elapsed < _speakingTime;
        }

        public void ShutUpAll()
        {
            _clock.Reset();
        }
    }
}

namespace AxTTSLib
{
    /// <summary>
    /// Puts a numbered bookmark (\mrk=N\) before each word of Ctltext, counting from FirstMark,
    /// after cutting runs of one repeated character down to RepeatLimit.
    /// </summary>
    public class AxInsertMarks : System.Windows.Forms.Control
    {
        public int RepeatLimit { get; set; }
        public int FirstMark { get; set; }
        public string Ctltext { get; set; }

        public string MarkedText
        {
            get
            {
                string text = Ctltext ?? string.Empty;
                if (RepeatLimit > 0)
                    text = Regex.Replace(text, @"(.)\1{" + RepeatLimit + ",}", m => new string(m.Value[0], RepeatLimit));
                var marked = new StringBuilder();
                int mark = FirstMark;
                foreach (Match word in Regex.Matches(text, @"\S+"))
                    marked.Append(marked.Length == 0 ? "" : " ").Append("\\mrk=").Append(mark++).Append('\\').Append(word.Value);
                return marked.ToString();
            }
        }
    }
}
