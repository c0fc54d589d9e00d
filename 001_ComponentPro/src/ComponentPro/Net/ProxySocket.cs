using System;
using System.Net;
using System.Net.Sockets;

namespace ComponentPro.Net
{
    /// <summary>
    /// A connection to a server, made directly or through a proxy.
    /// </summary>
    internal abstract class ProxySocket
    {
        /// <summary>
        /// Gets or sets the time, in milliseconds, that connecting, handshakes and sends may take.
        /// </summary>
        public int Timeout { get; set; }

        public abstract void Connect(string host, int port);

        public abstract bool DataAvailable { get; }

        public abstract SocketState GetState();

        /// <summary>
        /// Waits up to <paramref name="microSeconds"/> for the socket to become ready.
        /// </summary>
        public abstract bool Poll(int microSeconds, PollMode mode);

        public abstract int Send(byte[] buffer, int offset, int count, SocketFlags flags);

        public abstract int Receive(byte[] buffer, int offset, int count, SocketFlags flags);

        public abstract void Close();
    }

    /// <summary>
    /// A TCP connection straight to the server.
    /// </summary>
    internal class DirectSocket : ProxySocket
    {
        private Socket _socket;

        public Socket Socket
        {
            get { return _socket; }
        }

        public override void Connect(string host, int port)
        {
            Open(host, port);
        }

        /// <summary>
        /// Opens a TCP connection to <paramref name="host"/>, trying each of its addresses in turn.
        /// </summary>
        protected void Open(string host, int port)
        {
            SocketException error = null;
            foreach (IPAddress address in Dns.GetHostAddresses(host))
            {
                Socket socket = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                try
                {
                    IAsyncResult result = socket.BeginConnect(address, port, null, null);
                    if (!result.AsyncWaitHandle.WaitOne(Timeout))
                    {
                        throw new SocketException((int)SocketError.TimedOut);
                    }
                    socket.EndConnect(result);
                    socket.SendTimeout = Timeout;
                    _socket = socket;
                    return;
                }
                catch (SocketException ex)
                {
                    socket.Close();
                    error = ex;
                }
            }
            throw error ?? new SocketException((int)SocketError.HostNotFound);
        }

        public override bool DataAvailable
        {
            get { return _socket != null && _socket.Available > 0; }
        }

        public override SocketState GetState()
        {
            // A socket that is readable with nothing to read has been closed by the server.
            if (_socket == null || (_socket.Poll(0, SelectMode.SelectRead) && _socket.Available == 0))
            {
                return SocketState.Closed;
            }
            return SocketState.Connected;
        }

        public override bool Poll(int microSeconds, PollMode mode)
        {
            return _socket.Poll(microSeconds, (SelectMode)mode);
        }

        public override int Send(byte[] buffer, int offset, int count, SocketFlags flags)
        {
            return _socket.Send(buffer, offset, count, flags);
        }

        public override int Receive(byte[] buffer, int offset, int count, SocketFlags flags)
        {
            return _socket.Receive(buffer, offset, count, flags);
        }

        public override void Close()
        {
            if (_socket != null)
            {
                _socket.Close();
                _socket = null;
            }
        }
    }

    internal enum SocketState
    {
        Closed,
        Connected
    }

    /// <summary>
    /// What <see cref="ProxySocket.Poll"/> waits for; the values are those of <see cref="SelectMode"/>.
    /// </summary>
    internal enum PollMode
    {
        Read = SelectMode.SelectRead,
        Write = SelectMode.SelectWrite,
        Error = SelectMode.SelectError
    }

    /// <summary>
    /// A proxy's refusal or failure, carrying the reason as its message.
    /// </summary>
    public class ProxySocketException : SocketException
    {
        private readonly string _message;

        public ProxySocketException(string message)
            : base((int)SocketError.ConnectionRefused)
        {
            _message = message;
        }

        public override string Message
        {
            get { return _message; }
        }

        /// <summary>
        /// Gets the text that tells a user why <paramref name="exception"/> occurred.
        /// </summary>
        public static string GetSocketExceptionMessage(SocketException exception)
        {
            return exception.Message;
        }
    }
}
