namespace Welnemex.KesSocket {
    using System;
    using System.Diagnostics;
    using System.Net.Sockets;
    using System.Text;

    /// <summary>
    /// Defines the KES socket, common to both server and client.
    /// </summary>
    public abstract class KesSocket {
        public delegate void ReadEventHandler ( object sender, ReadEventArgs args );

        protected Socket _socket;
        protected KesSocketState _state;

        public KesSocket ( ) { }

        public KesSocket ( Socket socket ) {
            _socket = socket;
        }

        /// <summary>
        /// Optional name for this socket.
        /// </summary>
        public string Name { get; set; }

        public string LocalIpAddress {
            get {
                if ( _socket == null ) {
                    return string.Empty;
                }
                return _socket.LocalEndPoint.ToString();
            }
        }

        // fired when socket is closed
        public event EventHandler CloseEvent;

        // fired when data is read from socket.
        public event ReadEventHandler ReadEvent;

        public bool IsConnected {
            get { return IsSocketConnected(); }
        }

        private bool IsSocketConnected() {
            if ( _socket == null ) {
                return false;
            }

            bool readableOrClosed = _socket.Poll( 1000, SelectMode.SelectRead );
            bool nothingToRead = ( _socket.Available == 0 );
            if ( readableOrClosed && nothingToRead ) {
                return false;
            }
            return true;
        }

        public void Close() {
            try {
                if ( _socket != null ) {
                    _socket.Shutdown ( SocketShutdown.Both );
                    _socket.Close ( );
                }
            }
            catch ( Exception ) {
            }
            finally {
                _socket = null;
                _state = null;
            }
        }

        [Conditional("DEBUG")]
        internal void TraceMessage ( string format, params object[] args ) {
            if ( string.IsNullOrEmpty ( format ) )
                return;

            System.Diagnostics.Trace.TraceInformation ( format, args );
        }

        /// <summary>
        /// Event util that fires the Close event.
        /// </summary>
        void OnClose ( ) {
            if ( CloseEvent != null )
                CloseEvent ( this, EventArgs.Empty );
        }

        /// <summary>
        /// Event util that fires the Read event.
        /// </summary>
        /// <param name="message">Fired with the message string.</param>
        void OnRead ( string message ) {
            if ( ReadEvent != null )
                ReadEvent ( this, new ReadEventArgs ( message ) );
        }

        /// <summary>
        /// Reads from the socket.
        /// </summary>
        /// <param name="ar">The result of the async read from the queue.</param>
        protected void ReadCallback ( IAsyncResult ar ) {
            KesSocketState state = (KesSocketState) ar.AsyncState;
            Socket clientSocket = state.WorkSocket;

            if ( clientSocket.Connected ) {
                try {
                    // Read data from the client socket.  
                    int bytesRead = clientSocket.EndReceive ( ar );
                    if ( bytesRead > 0 ) {
                        state.AppendMessageFromBuffer ( bytesRead );

                        // Fire the read event for each whole message; the start of a next one waits
                        // for more data.
                        string message;
                        while ( ( message = state.TakeMessage ( ) ) != null ) {
                            OnRead ( message );
                        }

                        if ( clientSocket.Connected ) {
                            clientSocket.BeginReceive ( state.buffer, 0, KesSocketState.BUFFERSIZE, 0, out state.SocketError, new AsyncCallback ( ReadCallback ), state );
                        }
                    }
                    else {
                        // The host closed their socket.
                        OnClose ( );
                        Close ( );
                    }
                }

                catch ( ObjectDisposedException ) {
                    // Take no action if the socket is closed (i.e., session timed out) or disposed.
                }

                catch ( SocketException e ) {
                    // If the host closed their socket, or any other error ended the connection, fire
                    // the close event; a receive ended by this side's close takes no action.
                    if ( e.SocketErrorCode != SocketError.Interrupted && e.SocketErrorCode != SocketError.OperationAborted ) {
                        OnClose ( );
                    }
                }
            }
        }

        /// <summary>
        /// Sends string data or puts it in the queue for sending.
        /// </summary>
        /// <param name="data">The data to be sent.</param>
        public void SendData ( string data ) {
            if ( _state == null ) {
                _state = new KesSocketState ( ) { WorkSocket = _socket };
            }
            Send ( _state, data );
        }

        /// <summary>
        /// Sends data to a socket.
        /// </summary>
        /// <param name="state">Another connection state.</param>
        /// <param name="data">The string to send.</param>
        private void Send ( KesSocketState state, string data ) {
            // Convert the string data to byte data using Windows-1252 encoding.
            data = data.Trim ( );
            if ( !data.EndsWith ( KesSocketState.MSG_DELIM_END.ToString ( ) ) ) {
                data += KesSocketState.MSG_DELIM_END;
            }

            byte[] byteData = Encoding.GetEncoding ( 1252 ).GetBytes ( data );
            state.WorkSocket.BeginSend ( byteData, 0, byteData.Length, 0, out state.SocketError, new AsyncCallback ( SendCallback ), state );
        }

        /// <summary>
        /// Handling the sending of data over a socket.
        /// </summary>
        /// <param name="ar">The IAsyncResult from the sending queue.</param>
        private void SendCallback ( IAsyncResult ar ) {
            try {
                // Retrieve the socket from the state object.  
                KesSocketState state = (KesSocketState) ar.AsyncState;
                // Complete sending the data to the remote device.  
                state.WorkSocket.EndSend ( ar );
            }
            catch ( Exception ) {
            }
        }
    }
}
