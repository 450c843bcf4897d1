namespace Welnemex.KesSocket {
    /// <summary>
    /// Encapsulated the event data from a KesSocket Accept Event (for KesServers).
    /// </summary>
    public class AcceptEventArgs : System.EventArgs {
        public AcceptEventArgs( KesServerSocket socket ) {
            KSocket = socket;
        }

        public KesServerSocket KSocket { get; private set; }
    }
}
