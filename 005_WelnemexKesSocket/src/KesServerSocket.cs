namespace Welnemex.KesSocket {
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Threading;

    /// <summary>
    /// Defines the server socket.
    /// </summary>
    public class KesServerSocket : KesSocket {
        // Thread signal.

        public ManualResetEvent sig = new ManualResetEvent ( false );
        public delegate void AcceptEventHandler ( object sender, AcceptEventArgs args );

        private int _port;

        public event AcceptEventHandler AcceptEvent;

        public KesServerSocket ( int port ) {
            if ( port <= 0 ) {
                port = 5150;
            }

            _port = port;
        }

        public KesServerSocket ( Socket socket )
            : base ( socket ) {
            if ( socket == null ) {
                throw new ArgumentException ( "The provided socket cannot be null." );
            }

            _state = new KesSocketState ( ) { WorkSocket = socket };
        }

        public void StartListening ( ) {
            var host = Dns.GetHostEntry ( Dns.GetHostName ( ) ).AddressList [ 0 ];
            IPEndPoint localEndPoint = new IPEndPoint ( IPAddress.IPv6Any, _port );

            // Create the TCP listening socket
            _socket = new Socket ( AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp );
            _socket.SetSocketOption ( SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, false );

            try {
                // bind the listening socket to the port

                _socket.Bind ( localEndPoint );
                _socket.Listen ( 100 );

                while ( true ) {
                    // Set the event to non-signaled state.
                    sig.Reset ( );

                    // Start an asynchronous socket to listen for connections.
                    _socket.BeginAccept (
                        new AsyncCallback ( AcceptCallback ),
                        _socket );

                    // Wait until a connection is made before continuing.
                    sig.WaitOne ( );
                }
            }
            catch ( SocketException ) {
                // Bind or Listen failed, for example because the port is in use: the caller is told.
                throw;
            }
            catch ( Exception ) {
            }
        }

        public void StartReceiving ( ) {
            _state.WorkSocket.BeginReceive (
                _state.buffer,
                0, KesSocketState.BUFFERSIZE, 0, out _state.SocketError,
                new AsyncCallback ( ReadCallback ),
                _state
            );
        }

        /// <summary>
        /// Event util that fires the accept event event.
        /// </summary>
        /// <param name="socket">A new socket.</param>
        void OnAccept ( KesServerSocket socket ) {
            if ( AcceptEvent != null )
                AcceptEvent ( this, new AcceptEventArgs ( socket ) );
        }

        private void AcceptCallback ( IAsyncResult ar ) {
            // Signal the main thread to continue.
            sig.Set ( );

            // Get the socket that handles the client request
            var socket = (Socket) ar.AsyncState;
            socket = socket.EndAccept ( ar );

            OnAccept ( new KesServerSocket ( socket ) );
        }
    }
}
