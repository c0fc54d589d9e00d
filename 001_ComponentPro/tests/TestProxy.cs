/*
 * Plays a loopback proxy for tests. A background thread accepts connections and gives each one its
 * own background thread running Serve. Serve reads the handshake of the one protocol chosen at
 * construction, records it in Request and replies. On success it connects to the requested host
 * and relays bytes both ways until either side ends. Every serving thread reads User, Password and
 * RefuseTarget during its handshake, so tests set them before the client connects. Dispose stops
 * the listener, which ends the accept loop, while connections already being relayed keep running.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ComponentPro.Net;

namespace ComponentPro.Telnet.Tests
{
    /// <summary>
    /// A SOCKS4, SOCKS5 or HTTP CONNECT proxy on 127.0.0.1 that relays to the target a client asks for.
    /// </summary>
    internal sealed class TestProxy : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free port, and Port reads the chosen one back after Start.
        /// </summary>
        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly ProxyType _type;

        /// <summary>
        /// The credentials the proxy demands; null lets anybody through.
        /// </summary>
        public string User, Password;

        /// <summary>
        /// Set to refuse every target.
        /// </summary>
        public bool RefuseTarget;

        /// <summary>
        /// What the last client asked for, credentials included.
        /// </summary>
        public string Request;

        public TestProxy(ProxyType type)
        {
            _type = type;
            _listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        // Stopping the listener in Dispose makes this call throw SocketException,
                        // which the catch below takes as the end of the loop.
                        TcpClient client = _listener.AcceptTcpClient();
                        // Each client runs on its own thread, so a client stalled in its handshake
                        // doesn't hold up the next accept.
                        new Thread(() => Serve(client)) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException)
                {
                }
            }) { IsBackground = true }.Start();
        }

        public int Port
        {
            get { return ((IPEndPoint)_listener.LocalEndpoint).Port; }
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        /// <summary>
        /// Loops until count bytes have arrived, since NetworkStream.Read may return fewer bytes
        /// than asked for.
        /// </summary>
        private static byte[] Read(Stream stream, int count)
        {
            byte[] data = new byte[count];
            for (int read = 0; read < count; read += stream.Read(data, read, count - read))
            {
            }
            return data;
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                NetworkStream stream = client.GetStream();
                string host;
                int port;
                if (_type == ProxyType.Socks4)
                {
                    // SOCKS4 request: a version byte, a command byte, the port in two big-endian
                    // bytes, then a four-byte IPv4 address; the version and command bytes aren't
                    // checked.
                    byte[] head = Read(stream, 8);
                    StringBuilder user = new StringBuilder();
                    // The user id follows as a string ended by a zero byte; the loop also stops at
                    // -1, the end of the stream.
                    for (int b; (b = stream.ReadByte()) > 0; )
                    {
                        user.Append((char)b);
                    }
                    host = new IPAddress(new[] { head[4], head[5], head[6], head[7] }).ToString();
                    // Big-endian port: bytes 0x00 and 0x17 give 0 << 8 | 23 = 23.
                    port = head[2] << 8 | head[3];
                    Request = host + ":" + port + " " + user;
                    // With User null any user id passes, and RefuseTarget turns down even a
                    // matching one.
                    bool granted = !RefuseTarget && (User == null || User == user.ToString());
                    // Reply: a zero version byte, 90 for granted or 91 for rejected, then six
                    // bytes where a port and address would go.
                    stream.Write(new byte[] { 0, (byte)(granted ? 90 : 91), 0, 0, 0, 0, 0, 0 }, 0, 8);
                    if (!granted)
                    {
                        return;
                    }
                }
                else if (_type == ProxyType.Socks5)
                {
                    // Greeting: a version byte and a method count, then that many method bytes;
                    // element [1] of the first read is the count, so a count of 2 reads two method
                    // bytes.
                    byte[] methods = Read(stream, Read(stream, 2)[1]);
                    // Method 0 is no authentication and method 2 is username/password; the proxy
                    // offers only the one that User calls for.
                    byte method = (byte)(User == null ? 0 : 2);
                    if (Array.IndexOf(methods, method) < 0)
                    {
                        // 0xff tells the client that none of its methods is acceptable, and the
                        // connection then closes.
                        stream.Write(new byte[] { 5, 0xff }, 0, 2);
                        return;
                    }
                    stream.Write(new byte[] { 5, method }, 0, 2);
                    Request = "";
                    if (method == 2)
                    {
                        // Username/password subnegotiation: a version byte and the user length,
                        // then the user, then one length byte and the password, each decoded as
                        // UTF-8.
                        string user = Encoding.UTF8.GetString(Read(stream, Read(stream, 2)[1]));
                        string password = Encoding.UTF8.GetString(Read(stream, Read(stream, 1)[0]));
                        Request = user + ":" + password + " ";
                        // GetString never gives null, so a null Password with User set refuses
                        // every client.
                        bool accepted = user == User && password == Password;
                        // Reply: version 1, then status 0 for success or 1 for failure.
                        stream.Write(new byte[] { 1, (byte)(accepted ? 0 : 1) }, 0, 2);
                        if (!accepted)
                        {
                            return;
                        }
                    }
                    // Connect request: version, command, reserved byte and address type; the
                    // command isn't checked.
                    byte[] head = Read(stream, 4);
                    // Address type 3 is a domain name preceded by its length byte, and type 1 is
                    // IPv4 in four bytes; any other type is read as a 16-byte IPv6 address.
                    host = head[3] == 3 ? Encoding.ASCII.GetString(Read(stream, Read(stream, 1)[0]))
                                        : new IPAddress(Read(stream, head[3] == 1 ? 4 : 16)).ToString();
                    byte[] portBytes = Read(stream, 2);
                    port = portBytes[0] << 8 | portBytes[1];
                    // Appended after any credentials, giving e.g. user:secret localhost:23, or
                    // just localhost:23 without authentication.
                    Request += host + ":" + port;
                    // Reply: version 5, status 0 for success or 5 for connection refused, and a
                    // reserved 0. Then comes a bound address of type 3, holding the four-byte name
                    // "name", and port 0, eleven bytes in all: 4 + 1 + 4 + 2.
                    stream.Write(new byte[] { 5, (byte)(RefuseTarget ? 5 : 0), 0, 3, 4, (byte)'n', (byte)'a', (byte)'m', (byte)'e', 0, 0 }, 0, 11);
                    if (RefuseTarget)
                    {
                        return;
                    }
                }
                else
                {
                    StringBuilder headers = new StringBuilder();
                    // Reads one byte at a time so nothing past the blank line that ends the
                    // headers is consumed; those later bytes belong to the relayed stream.
                    while (!headers.ToString().EndsWith("\r\n\r\n"))
                    {
                        headers.Append((char)stream.ReadByte());
                    }
                    Request = headers.ToString();
                    // The request line is CONNECT host:port HTTP/1.1, so the second
                    // space-separated word, split at the colon, gives the host and the port.
                    string[] target = Request.Split(' ')[1].Split(':');
                    host = target[0];
                    port = int.Parse(target[1]);
                    // Needs the exact header line; with User "u" and Password "p" that is
                    // Proxy-Authorization: Basic dTpw followed by CRLF.
                    bool authorized = User == null || Request.Contains("Proxy-Authorization: Basic " +
                        Convert.ToBase64String(Encoding.UTF8.GetBytes(User + ":" + Password)) + "\r\n");
                    string status = authorized ? "200 Connection established" : "407 Proxy Authentication Required";
                    byte[] response = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\n\r\n");
                    stream.Write(response, 0, response.Length);
                    if (!authorized)
                    {
                        return;
                    }
                }
                // Relays both ways: a second thread copies target to client while this thread
                // copies client to target. When the client stops sending, leaving the using closes
                // the target, which ends the other copy, and then the client closes.
                using (TcpClient server = new TcpClient(host, port))
                {
                    new Thread(() => Copy(server.GetStream(), stream)) { IsBackground = true }.Start();
                    Copy(stream, server.GetStream());
                }
            }
        }

        /// <summary>
        /// Exceptions are swallowed, since one side closing mid-copy is the usual way a relay ends.
        /// </summary>
        private static void Copy(Stream from, Stream to)
        {
            try
            {
                from.CopyTo(to);
            }
            catch (Exception)
            {
            }
        }
    }
}
