using System;
using ComponentPro.Net;
using ComponentPro.Net.Terminal;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    public class ProxyTests
    {
        private static TelnetVirtualTerminal Terminal(TestServer server, TestProxy proxy, ProxyType type, string user = null, string password = null, string domain = null)
        {
            TelnetVirtualTerminal terminal = new TelnetVirtualTerminal(80, 24);
            terminal.ServerName = "localhost";
            terminal.ServerPort = server.Port;
            terminal.Proxy = new WebProxyEx
            {
                Server = "127.0.0.1", Port = proxy.Port, ProxyType = type,
                UserName = user, Password = password, Domain = domain,
                AuthenticationMethod = ProxyHttpConnectAuthMethod.Basic
            };
            return terminal;
        }

        [Theory]
        [InlineData(ProxyType.Socks4, null, "127.0.0.1:{0} ")]
        [InlineData(ProxyType.Socks4, "alice", "127.0.0.1:{0} alice")]
        [InlineData(ProxyType.Socks5, null, "localhost:{0}")]
        [InlineData(ProxyType.Socks5, "alice", "alice:secret localhost:{0}")]
        [InlineData(ProxyType.HttpConnect, null, "CONNECT localhost:{0} HTTP/1.1\r\nHost: localhost:{0}\r\n\r\n")]
        [InlineData(ProxyType.HttpConnect, "alice", "Proxy-Authorization: Basic Q09SUFxhbGljZTpzZWNyZXQ=\r\n")]
        public void ConnectsThroughTheProxy(ProxyType type, string user, string request)
        {
            using (TestServer server = new TestServer())
            using (TestProxy proxy = new TestProxy(type))
            {
                proxy.User = user == null ? null : type == ProxyType.HttpConnect ? "CORP\\" + user : user;
                proxy.Password = "secret";
                TelnetVirtualTerminal terminal = Terminal(server, proxy, type, user, "secret", "CORP");
                terminal.Connect();
                Assert.Contains(string.Format(request, server.Port), proxy.Request);
                server[0].Send("through the proxy");
                Wait.Until(() => terminal.Screen.ToString().StartsWith("through the proxy"));
                server[0].WaitFor("\xff\xfd\x01");
                terminal.Disconnect();
            }
        }

        [Fact]
        public void RefusalsReachTheCallerAsTelnetExceptions()
        {
            using (TestServer server = new TestServer())
            {
                using (TestProxy proxy = new TestProxy(ProxyType.Socks4) { RefuseTarget = true })
                {
                    Refused(Terminal(server, proxy, ProxyType.Socks4), "refused the connection to localhost:" + server.Port + " (code 91)");
                }
                using (TestProxy proxy = new TestProxy(ProxyType.Socks5) { User = "alice", Password = "secret" })
                {
                    Refused(Terminal(server, proxy, ProxyType.Socks5, "alice", "wrong"), "refused the user name or password");
                    Refused(Terminal(server, proxy, ProxyType.Socks5), "accepts none of the offered authentication methods");
                }
                using (TestProxy proxy = new TestProxy(ProxyType.Socks5) { RefuseTarget = true })
                {
                    Refused(Terminal(server, proxy, ProxyType.Socks5), "could not connect to localhost:" + server.Port + ": connection refused");
                }
                using (TestProxy proxy = new TestProxy(ProxyType.HttpConnect) { User = "alice", Password = "secret" })
                {
                    Refused(Terminal(server, proxy, ProxyType.HttpConnect, "alice", "wrong"), "HTTP/1.1 407 Proxy Authentication Required");
                }
            }
        }

        private static void Refused(TelnetVirtualTerminal terminal, string reason)
        {
            TelnetException error = Assert.Throws<TelnetException>(() => terminal.Connect());
            Assert.Contains(reason, error.Message);
            Assert.Equal(ShellSessionState.Disconnected, terminal.State);
        }
    }
}
