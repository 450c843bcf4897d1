using System.Collections.Concurrent;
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
            const int port = 5391;
            var serverRead = new BlockingCollection<string>();
            var clientRead = new BlockingCollection<string>();
            var server = new KesServerSocket(port);
            server.AcceptEvent += (sender, e) =>
            {
                e.KSocket.ReadEvent += (s, r) => { serverRead.Add(r.Message); e.KSocket.SendData("pong ä"); };
                e.KSocket.StartReceiving();
            };
            new Thread(server.StartListening) { IsBackground = true }.Start();
            Thread.Sleep(300);

            var client = new KesClientSocket { ServerIpAddress = "127.0.0.1", ServerPort = port };
            client.ReadEvent += (s, r) => clientRead.Add(r.Message);
            Assert.True(client.Connect());
            Assert.True(client.IsConnected);
            client.SendData("  ping  ");
            Assert.True(serverRead.TryTake(out string atServer, 5000));
            Assert.Equal("ping" + KesSocketState.MSG_DELIM_END, atServer);
            Assert.True(clientRead.TryTake(out string atClient, 5000));
            Assert.Equal("pong ä" + KesSocketState.MSG_DELIM_END, atClient);
        }

        [Fact]
        public void StateCollectsBytesUntilTheEndDelimiter()
        {
            var state = new KesSocketState();
            byte[] part = System.Text.Encoding.GetEncoding(1252).GetBytes("ab");
            part.CopyTo(state.buffer, 0);
            state.AppendMessageFromBuffer(part.Length);
            Assert.False(state.EndOfMessageFound);
            state.buffer[0] = System.Text.Encoding.GetEncoding(1252).GetBytes(KesSocketState.MSG_DELIM_END.ToString())[0];
            state.AppendMessageFromBuffer(1);
            Assert.True(state.EndOfMessageFound);
            Assert.Equal("ab" + KesSocketState.MSG_DELIM_END, state.MessageText);
            state.ClearMessage();
            Assert.Equal(string.Empty, state.MessageText);
        }
    }
}
