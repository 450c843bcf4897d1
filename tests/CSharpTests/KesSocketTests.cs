/*
 * Tests a delimited TCP message library over the loopback address. In each test a server runs
 * StartListening on a background thread, and for each accepted connection the test handler
 * subscribes to the socket's ReadEvent and then starts receiving. A client connects and sends, and
 * each message arrives with MSG_DELIM_END appended. Messages raised on receive threads are
 * collected in a BlockingCollection or in a StringBuilder under a lock, and assertions wait with
 * timeouts. Each test uses its own port, and a 300 ms sleep gives the listener time to start.
 */
using System.Collections.Concurrent;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Welnemex.KesSocket;
using Xunit;

namespace CSharpTests
{
    public class KesSocketTests
    {
        [Fact]
        public void ServerAndClientExchangeTerminatedMessages()
        {
            // Each test has its own port, so its listener cannot clash with another test's.
            const int port = 5391;
            var serverRead = new BlockingCollection<string>();
            var clientRead = new BlockingCollection<string>();
            var server = new KesServerSocket(port);
            server.AcceptEvent += (sender, e) =>
            {
                // The handler is attached before StartReceiving so the first message cannot be
                // missed; the server answers every message it reads.
                e.KSocket.ReadEvent += (s, r) => { serverRead.Add(r.Message); e.KSocket.SendData("pong ä"); };
                e.KSocket.StartReceiving();
            };
            // StartListening blocks, so it runs on a background thread that will not keep the test
            // process alive.
            new Thread(server.StartListening) { IsBackground = true }.Start();
            Thread.Sleep(300);

            var client = new KesClientSocket { ServerIpAddress = "127.0.0.1", ServerPort = port };
            client.ReadEvent += (s, r) => clientRead.Add(r.Message);
            Assert.True(client.Connect());
            Assert.True(client.IsConnected);
            // Surrounding spaces are trimmed before sending, so "  ping  " arrives as "ping" plus
            // the delimiter; the server's "ä" reply checks that a non-ASCII character survives.
            client.SendData("  ping  ");
            Assert.True(serverRead.TryTake(out string atServer, 5000));
            Assert.Equal("ping" + KesSocketState.MSG_DELIM_END, atServer);
            Assert.True(clientRead.TryTake(out string atClient, 5000));
            Assert.Equal("pong ä" + KesSocketState.MSG_DELIM_END, atClient);
        }

        [Fact]
        public void MessagesSentBackToBackArriveOnceInOrderAndClosingGoesOn()
        {
            const int port = 5392;
            var atServer = new StringBuilder();
            var atClient = new StringBuilder();
            var closed = new ManualResetEventSlim();
            var server = new KesServerSocket(port);
            server.AcceptEvent += (sender, e) =>
            {
                // An echo server: the received text, delimiter included, is sent straight back.
                e.KSocket.ReadEvent += (s, r) => { lock (atServer) atServer.Append(r.Message); e.KSocket.SendData(r.Message); };
                e.KSocket.CloseEvent += (s, a) => closed.Set();
                e.KSocket.StartReceiving();
            };
            new Thread(server.StartListening) { IsBackground = true }.Start();
            Thread.Sleep(300);

            var client = new KesClientSocket { ServerIpAddress = "127.0.0.1", ServerPort = port };
            client.ReadEvent += (s, r) => { lock (atClient) atClient.Append(r.Message); };
            Assert.True(client.Connect());
            string sent = string.Empty;
            // Five sends with no wait between them; the expected text is their concatenation, each
            // with its delimiter.
            for (int i = 1; i <= 5; i++)
            {
                client.SendData("to server " + i + " café");
                sent += "to server " + i + " café" + KesSocketState.MSG_DELIM_END;
            }
            // Waits up to 5 s for the echoes, then 300 ms more so that any duplicate would already
            // be there; string equality then proves each message arrived once and in order.
            for (int wait = 0; wait < 50 && atClient.Length < sent.Length; wait++) Thread.Sleep(100);
            Thread.Sleep(300);
            lock (atServer) Assert.Equal(sent, atServer.ToString());
            lock (atClient) Assert.Equal(sent, atClient.ToString());

            // A receive ended by this side's close must not bring the program down (the close races
            // with the ending receive, so several clients try it).
            client.Close();
            // After the close, ten fresh clients each connect, get an echo and close, which shows
            // the server is still serving.
            Assert.True(closed.Wait(5000), "the server saw no close");
            for (int i = 0; i < 10; i++)
            {
                var next = new KesClientSocket { ServerIpAddress = "127.0.0.1", ServerPort = port };
                var echoed = new ManualResetEventSlim();
                next.ReadEvent += (s, r) => echoed.Set();
                Assert.True(next.Connect());
                next.SendData("again");
                Assert.True(echoed.Wait(5000));
                next.Close();
            }
            Thread.Sleep(300);
            // The closed client reports itself as no longer connected.
            Assert.False(client.IsConnected);
        }

        [Fact]
        public void MessagesAreCutAtTheirEndDelimiterHoweverTheyArriveAndAPortInUseIsReported()
        {
            const int port = 5393;
            var atServer = new BlockingCollection<string>();
            var server = new KesServerSocket(port);
            server.AcceptEvent += (sender, e) =>
            {
                e.KSocket.ReadEvent += (s, r) => atServer.Add(r.Message);
                e.KSocket.StartReceiving();
            };
            new Thread(server.StartListening) { IsBackground = true }.Start();
            Thread.Sleep(300);
            // A second server on the same port fails when it starts listening, with a
            // SocketException.
            Assert.Throws<SocketException>(() => new KesServerSocket(port).StartListening());

            // A raw TcpClient writes bytes in code page 1252, splitting "second" across two
            // writes; the server must still yield exactly three messages.
            using (var peer = new TcpClient("127.0.0.1", port))
            {
                var encoding = Encoding.GetEncoding(1252);
                byte[] first = encoding.GetBytes("first" + KesSocketState.MSG_DELIM_END + "sec");
                byte[] rest = encoding.GetBytes("ond" + KesSocketState.MSG_DELIM_END + "third" + KesSocketState.MSG_DELIM_END);
                peer.GetStream().Write(first, 0, first.Length);
                Thread.Sleep(300);
                peer.GetStream().Write(rest, 0, rest.Length);
                foreach (string expected in new[] { "first", "second", "third" })
                {
                    Assert.True(atServer.TryTake(out string message, 5000), "no " + expected);
                    Assert.Equal(expected + KesSocketState.MSG_DELIM_END, message);
                }
            }
        }

        [Fact]
        public void StateCollectsBytesUntilTheEndDelimiter()
        {
            // The state is fed by hand: bytes are copied into its buffer and the count is passed
            // to AppendMessageFromBuffer.
            var state = new KesSocketState();
            byte[] part = System.Text.Encoding.GetEncoding(1252).GetBytes("ab");
            part.CopyTo(state.buffer, 0);
            state.AppendMessageFromBuffer(part.Length);
            Assert.False(state.EndOfMessageFound);
            // The delimiter is one character that encodes to a single byte in code page 1252, so
            // index 0 is all of it.
            state.buffer[0] = System.Text.Encoding.GetEncoding(1252).GetBytes(KesSocketState.MSG_DELIM_END.ToString())[0];
            state.AppendMessageFromBuffer(1);
            Assert.True(state.EndOfMessageFound);
            // Text from both appends has built up in MessageText until ClearMessage empties it.
            Assert.Equal("ab" + KesSocketState.MSG_DELIM_END, state.MessageText);
            state.ClearMessage();
            Assert.Equal(string.Empty, state.MessageText);
        }
    }
}
