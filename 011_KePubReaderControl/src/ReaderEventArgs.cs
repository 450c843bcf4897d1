using System;

namespace KePubReaderControl
{
    public class DiagnosticMessageEventArgs : EventArgs
    {
        public string Message { get; set; }
    }

    /// <summary>The word being read, for the magnifier window.</summary>
    public class MagnifyReadWordEventArgs : EventArgs
    {
        public string ReadWord { get; set; }
    }

    /// <summary>A message the reader page posts: its type and its text.</summary>
    public class JavascriptMessageData
    {
        public MessageType MsgType { get; set; }
        public string Message { get; set; }

        public override string ToString()
        {
            return string.Format("jsMsg: {0} - '{1}'", MsgType, Message);
        }
    }
}
