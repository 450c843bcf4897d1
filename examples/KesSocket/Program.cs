/*
 * Runs a listener on a background thread, connects a client to it, and waits until both sides have
 * printed one received message.
 */
using System;
using System.Threading;
using Welnemex.KesSocket;

// A KesServerSocket and a KesClientSocket on localhost exchange messages both ways.
class Program
{
    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 5150;
        // Set to two: the server's read handler signals once and the client's signals once, so
        // Wait returns true only after both messages arrive.
        var done = new CountdownEvent(2);
        var server = new KesServerSocket(port);
        server.AcceptEvent += (sender, e) =>
        {
            e.KSocket.ReadEvent += (s, r) =>
            {
                Console.WriteLine("server read: " + r.Message);
                e.KSocket.SendData("hello client");
                done.Signal();
            };
            e.KSocket.StartReceiving();
        };
        new Thread(server.StartListening) { IsBackground = true }.Start();
        // The pause gives the listener thread time to start before Connect is called.
        Thread.Sleep(500);

        var client = new KesClientSocket { ServerIpAddress = "127.0.0.1", ServerPort = port };
        client.ReadEvent += (s, r) => { Console.WriteLine("client read: " + r.Message); done.Signal(); };
        Console.WriteLine("connected: " + client.Connect());
        client.SendData("hello server");
        Console.WriteLine(done.Wait(5000) ? "exchanged" : "timed out");
        client.Close();
    }
}
