using System;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace ComponentPro.Net
{
    /// <summary>
    /// A connection through a SOCKS4, SOCKS5 or HTTP CONNECT proxy: after the handshake it carries the
    /// session exactly as a direct connection does.
    /// </summary>
    internal sealed class WebProxySocket : DirectSocket
    {
        private static readonly string[] Socks5Replies =
        {
            null, "general SOCKS server failure", "connection not allowed by ruleset", "network unreachable",
            "host unreachable", "connection refused", "TTL expired", "command not supported", "address type not supported"
        };

        private readonly WebProxyEx _proxy;

        public WebProxySocket(WebProxyEx proxy)
        {
            _proxy = proxy;
        }

        public override void Connect(string host, int port)
        {
            Open(_proxy.Server, _proxy.Port);
            Socket.ReceiveTimeout = Timeout;
            try
            {
                switch (_proxy.ProxyType)
                {
                    case ProxyType.Socks4:
                        ConnectSocks4(host, port);
                        break;
                    case ProxyType.Socks5:
                        ConnectSocks5(host, port);
                        break;
                    default:
                        ConnectHttp(host, port);
                        break;
                }
            }
            catch
            {
                Close();
                throw;
            }
            // An idle session never times out.
            Socket.ReceiveTimeout = 0;
        }

        private void ConnectSocks4(string host, int port)
        {
            IPAddress address = Array.Find(Dns.GetHostAddresses(host), a => a.AddressFamily == AddressFamily.InterNetwork);
            if (address == null)
            {
                throw new ProxySocketException(string.Format("SOCKS4 needs an IPv4 address, and {0} has none.", host));
            }
            byte[] user = Encoding.ASCII.GetBytes(_proxy.UserName ?? string.Empty);
            byte[] request = new byte[9 + user.Length];
            request[0] = 4;
            request[1] = 1;
            request[2] = (byte)(port >> 8);
            request[3] = (byte)port;
            address.GetAddressBytes().CopyTo(request, 4);
            user.CopyTo(request, 8);
            SendAll(request);

            byte[] reply = ReceiveAll(8);
            if (reply[1] != 90)
            {
                throw new ProxySocketException(string.Format("The SOCKS4 proxy refused the connection to {0}:{1} (code {2}).", host, port, reply[1]));
            }
        }

        private void ConnectSocks5(string host, int port)
        {
            bool withPassword = !string.IsNullOrEmpty(_proxy.UserName);
            SendAll(withPassword ? new byte[] { 5, 2, 0, 2 } : new byte[] { 5, 1, 0 });
            byte method = ReceiveAll(2)[1];
            if (method == 2 && withPassword)
            {
                // RFC 1929: the user name and the password, each after its length.
                byte[] user = Encoding.UTF8.GetBytes(_proxy.UserName);
                byte[] password = Encoding.UTF8.GetBytes(_proxy.Password ?? string.Empty);
                byte[] request = new byte[3 + user.Length + password.Length];
                request[0] = 1;
                request[1] = (byte)user.Length;
                user.CopyTo(request, 2);
                request[2 + user.Length] = (byte)password.Length;
                password.CopyTo(request, 3 + user.Length);
                SendAll(request);
                if (ReceiveAll(2)[1] != 0)
                {
                    throw new ProxySocketException("The SOCKS5 proxy refused the user name or password.");
                }
            }
            else if (method != 0)
            {
                throw new ProxySocketException("The SOCKS5 proxy accepts none of the offered authentication methods.");
            }

            IPAddress address;
            byte[] target;
            byte type;
            if (IPAddress.TryParse(host, out address))
            {
                target = address.GetAddressBytes();
                type = (byte)(address.AddressFamily == AddressFamily.InterNetwork ? 1 : 4);
            }
            else
            {
                byte[] name = Encoding.ASCII.GetBytes(host);
                target = new byte[1 + name.Length];
                target[0] = (byte)name.Length;
                name.CopyTo(target, 1);
                type = 3;
            }
            byte[] connect = new byte[6 + target.Length];
            connect[0] = 5;
            connect[1] = 1;
            connect[3] = type;
            target.CopyTo(connect, 4);
            connect[4 + target.Length] = (byte)(port >> 8);
            connect[5 + target.Length] = (byte)port;
            SendAll(connect);

            byte[] reply = ReceiveAll(4);
            if (reply[1] != 0)
            {
                string reason = reply[1] < Socks5Replies.Length ? Socks5Replies[reply[1]] : "code " + reply[1];
                throw new ProxySocketException(string.Format("The SOCKS5 proxy could not connect to {0}:{1}: {2}.", host, port, reason));
            }
            // The address the proxy bound, then its port.
            int length;
            switch (reply[3])
            {
                case 1:
                    length = 4;
                    break;
                case 4:
                    length = 16;
                    break;
                default:
                    length = ReceiveAll(1)[0];
                    break;
            }
            ReceiveAll(length + 2);
        }

        private void ConnectHttp(string host, int port)
        {
            StringBuilder request = new StringBuilder();
            request.AppendFormat("CONNECT {0}:{1} HTTP/1.1\r\nHost: {0}:{1}\r\n", host, port);
            if (!string.IsNullOrEmpty(_proxy.UserName))
            {
                string user = string.IsNullOrEmpty(_proxy.Domain) ? _proxy.UserName : _proxy.Domain + "\\" + _proxy.UserName;
                string credentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + _proxy.Password));
                request.AppendFormat("Proxy-Authorization: Basic {0}\r\n", credentials);
            }
            request.Append("\r\n");
            SendAll(Encoding.ASCII.GetBytes(request.ToString()));

            // The response is read a byte at a time, so that nothing after its headers is taken.
            StringBuilder response = new StringBuilder();
            while (!response.ToString().EndsWith("\r\n\r\n"))
            {
                response.Append((char)ReceiveAll(1)[0]);
            }
            string status = response.ToString().Split('\r')[0];
            string[] parts = status.Split(' ');
            if (parts.Length < 2 || parts[1].Length != 3 || parts[1][0] != '2')
            {
                throw new ProxySocketException("The HTTP proxy refused the connection: " + status);
            }
        }

        private void SendAll(byte[] data)
        {
            Send(data, 0, data.Length, SocketFlags.None);
        }

        private byte[] ReceiveAll(int count)
        {
            byte[] data = new byte[count];
            for (int received = 0; received < count; )
            {
                int read = Receive(data, received, count - received, SocketFlags.None);
                if (read == 0)
                {
                    throw new ProxySocketException("The proxy closed the connection.");
                }
                received += read;
            }
            return data;
        }
    }
}
