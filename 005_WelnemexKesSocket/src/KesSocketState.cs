/*
 * Holds the receive side of one connection. Each read fills buffer, and AppendMessageFromBuffer
 * decodes that many bytes as Windows-1252 into the growing text. TakeMessage then cuts whole
 * messages off its front at MSG_DELIM_END and leaves any partial tail for later reads.
 */
namespace Welnemex.KesSocket {
    using System;
    using System.Diagnostics;
    using System.Net.Sockets;
    using System.Text;

    /// <summary>
    /// Holds the state of a socket connection.
    /// </summary>
    public class KesSocketState {
        public const int MSG_ID_ACK = 1;
        public const char MSG_DELIM = '§';
        public const char MSG_DELIM_SUB = '¦';
        public const char MSG_DELIM_SUB_SUB = '°';
        public const char MSG_DELIM_END = '»';
        public const int BUFFERSIZE = 2048;
        /// <summary>
        /// Reused for every receive; only the first bytesRead bytes of a read are valid.
        /// </summary>
        public byte[] buffer = new byte[BUFFERSIZE];

        public Socket WorkSocket = null;
        /// <summary>
        /// Filled through the out argument of BeginReceive and BeginSend.
        /// </summary>
        public SocketError SocketError = SocketError.Success;

        // Received data string.
        private StringBuilder sb = new StringBuilder();

        public bool EndOfMessageFound {
            get {
                // Trailing whitespace is ignored. A text holding one whole message followed by
                // part of another gives false.
                return MessageText.Trim ( ).EndsWith ( KesSocketState.MSG_DELIM_END.ToString ( ) );
            }
        }

        public string MessageText {
            get { return sb.ToString ( ); }
        }

        /// <summary>
        /// Removes the first whole message, up to and including its end delimiter, and returns it;
        /// null while no whole message has arrived.
        /// </summary>
        public string TakeMessage ( ) {
            string text = sb.ToString ( );
            // Example: with text "A»B", end is 1, "A»" is removed and returned, and "B" waits for
            // the rest.
            int end = text.IndexOf ( MSG_DELIM_END );
            if ( end < 0 )
                return null;
            sb.Remove ( 0, end + 1 );
            return text.Substring ( 0, end + 1 );
        }

        public void ClearMessage ( ) {
            Trace.TraceInformation ( "KesSocketState - ClearMessage" );
            // Also drops any partial message not yet ended.
            sb.Clear ( );
            Array.Clear ( buffer, 0, BUFFERSIZE );
        }

        public void AppendMessageFromBuffer ( int bytesRead ) {
            // Windows-1252 maps each byte to one char, so a read that ends mid-message never
            // splits a character.
            string messagePart = Encoding.GetEncoding ( 1252 ).GetString ( buffer, 0, bytesRead );
            Trace.TraceInformation ( "KesSocketState - AppendMessageFromBuffer: sb: {0} msg: {1}", sb.ToString ( ), messagePart );
            sb.Append ( messagePart );
        }
    }
}
