namespace Welnemex.KesSocket {
    /// <summary>
    /// Encapsulated the event data from a KesSocket Read Event.
    /// </summary>
    public class ReadEventArgs : System.EventArgs {
        public ReadEventArgs ( string message ) {
            Message = message;
        }

        public string Message { get; private set; }
    }
}
