/*
 * Gives tests a loopback TCP server. An accept thread adds a Peer for each connection to a locked
 * list in arrival order, and each Peer runs its own thread that appends everything received to a
 * buffer. Tests fetch the nth connection through the indexer, which blocks until that connection
 * exists, then send text or wait for expected text. All waiting goes through Wait.Until, which
 * fails the test after five seconds. Text maps one-to-one to bytes through Latin1, so test strings
 * can carry any byte value.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    /// <summary>
    /// A small server on 127.0.0.1 that records what each connection sends and sends what a test gives it.
    /// </summary>
    internal sealed class TestServer : IDisposable
    {
        public static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// Written by the accept thread and read by test threads, so every access locks it.
        /// </summary>
        private readonly List<Peer> _peers = new List<Peer>();

        public TestServer()
        {
            _listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port
        {
            get { return ((IPEndPoint)_listener.LocalEndpoint).Port; }
        }

        /// <summary>
        /// Waits for the connection with the given index.
        /// </summary>
        public Peer this[int index]
        {
            get
            {
                // Index 0 is the first connection accepted; the wait fails the test if that
                // connection hasn't arrived within five seconds.
                Wait.Until(() => { lock (_peers) return _peers.Count > index; });
                lock (_peers) return _peers[index];
            }
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    // Stop in Dispose makes this call throw SocketException, which ends the loop.
                    Peer peer = new Peer(_listener.AcceptTcpClient());
                    lock (_peers) _peers.Add(peer);
                }
            }
            catch (SocketException)
            {
            }
        }

        public void Dispose()
        {
            _listener.Stop();
            // Closing each peer also ends its read thread, which then sets Closed.
            lock (_peers) _peers.ForEach(p => p.Close());
        }

        internal sealed class Peer
        {
            private readonly TcpClient _client;
            private readonly StringBuilder _received = new StringBuilder();

            public Peer(TcpClient client)
            {
                _client = client;
                new Thread(Read) { IsBackground = true }.Start();
            }

            /// <summary>
            /// Set by the read thread once the peer sends end of stream or a read fails, which
            /// includes after Close.
            /// </summary>
            public bool Closed { get; private set; }

            /// <summary>
            /// Gets all the connection has sent, one character a byte.
            /// </summary>
            public string Received
            {
                get { lock (_received) return _received.ToString(); }
            }

            private void Read()
            {
                byte[] buffer = new byte[4096];
                try
                {
                    int count;
                    while ((count = _client.GetStream().Read(buffer, 0, buffer.Length)) > 0)
                    {
                        // Locked because Received reads the buffer from other threads.
                        lock (_received) _received.Append(Latin1.GetString(buffer, 0, count));
                    }
                }
                catch (Exception)
                {
                }
                Closed = true;
            }

            public void Send(string text)
            {
                byte[] data = Latin1.GetBytes(text);
                _client.GetStream().Write(data, 0, data.Length);
            }

            public void WaitFor(string text)
            {
                // The failure message passes both strings through Escape so control bytes show.
                Wait.Until(() => Received.Contains(text), "the server to receive " + Escape(text) + ", got " + Escape(Received));
            }

            public void Close()
            {
                _client.Close();
            }
        }

        public static string Escape(string text)
        {
            StringBuilder result = new StringBuilder();
            foreach (char c in text)
            {
                // Characters outside space to tilde become \x with at least two hex digits, e.g.
                // CR LF gives \x0d\x0a.
                result.Append(c < ' ' || c > '~' ? string.Format("\\x{0:x2}", (int)c) : c.ToString());
            }
            return result.ToString();
        }
    }

    internal static class Wait
    {
        /// <summary>
        /// Waits up to five seconds for <paramref name="condition"/>, running <see cref="Pump"/> meanwhile.
        /// </summary>
        public static void Until(Func<bool> condition, string what = "the condition")
        {
            DateTime end = DateTime.UtcNow.AddSeconds(5);
            // The condition is tried before any sleep, so a condition that is already true returns
            // at once.
            while (!condition())
            {
                // Assert.True throws once the deadline passes, which fails the test with the given
                // description.
                Assert.True(DateTime.UtcNow < end, "Timed out waiting for " + what);
                // ThreadStatic makes Pump belong to the waiting thread, so it is null, and
                // skipped, on threads that never set it.
                if (Pump != null)
                {
                    Pump();
                }
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// Set by the tests of the control, which need the form's messages handled while they wait.
        /// </summary>
        [ThreadStatic]
        public static Action Pump;
    }
}
