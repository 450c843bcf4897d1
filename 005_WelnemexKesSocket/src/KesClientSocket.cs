/*
 * Opens a TCP connection to ServerIpAddress and ServerPort through an IPv6 socket that also
 * accepts IPv4 addresses, then starts the first asynchronous receive. The inherited ReadCallback
 * re-arms each later read.
 */
namespace Welnemex.KesSocket {
    /// <summary>
    /// Defines the KES Client socket, with connection attempt logic.
    /// </summary>
    public class KesClientSocket : KesSocket {
        public string ServerIpAddress { get; set; }
        public int ServerPort { get; set; }

        /// <summary>
        /// Attempts to connect to a socket.
        /// </summary>
        /// <returns></returns>
        public bool Connect() {
            // A new connection is made only when there is no state, as after Close, or its socket
            // has dropped; otherwise the current status is returned.
            if ( _state == null || !_state.WorkSocket.Connected ) {
                System.Net.IPEndPoint remoteEP = new System.Net.IPEndPoint( System.Net.IPAddress.IPv6Any, ServerPort );
                // Parse throws on unreadable text before any socket is created.
                remoteEP.Address = System.Net.IPAddress.Parse( ServerIpAddress );
                _socket = new System.Net.Sockets.Socket( System.Net.Sockets.AddressFamily.InterNetworkV6, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp );
                _socket.SetSocketOption( System.Net.Sockets.SocketOptionLevel.IPv6, System.Net.Sockets.SocketOptionName.IPv6Only, false );
                // A blocking connect that fails throws, so the old _state is kept.
                _socket.Connect( remoteEP );
                _state = new KesSocketState ( ) { WorkSocket = _socket };
                _state.WorkSocket.BeginReceive( _state.buffer, 0, KesSocketState.BUFFERSIZE, 0, out _state.SocketError, new System.AsyncCallback( ReadCallback ), _state );
            }

            return _state.WorkSocket.Connected;
        }
    }
}
