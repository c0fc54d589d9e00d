/*
 * Exercises TelnetShell's connection lifecycle against a local test server. It covers the three
 * ways to connect, reconnecting through the proxy given to the constructor, refusing a second
 * Connect while a session is live, checks on ServerName and ServerPort, and the Begin/End
 * asynchronous pattern with its completion events. Accepted connections appear on the server as
 * indexed peers in arrival order. So server[0], server[1] and server[2] let a test tell which
 * socket a Disconnect or Dispose actually closed.
 */
using System;
using System.Reflection;
using System.Threading;
using ComponentPro.Net;
using ComponentPro.Net.Terminal;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    public class TelnetShellTests
    {
        [Fact]
        public void ConnectsInEachFormAndDisconnects()
        {
            using (TestServer server = new TestServer())
            {
                TelnetShell shell = new TelnetShell();
                // The padding checks that ServerName trims surrounding spaces, as the assertion
                // after Connect shows.
                shell.ServerName = " 127.0.0.1 ";
                shell.ServerPort = server.Port;
                shell.Connect();
                Assert.Equal(ShellSessionState.Connected, shell.State);
                Assert.Equal("127.0.0.1", shell.ServerName);
                shell.Disconnect();
                Assert.Equal(ShellSessionState.Disconnected, shell.State);
                // Closing is checked from the server's side, so Disconnect must really close the
                // socket and not only change State.
                Wait.Until(() => server[0].Closed);

                shell.Connect("127.0.0.1", server.Port);
                Assert.Equal(ShellSessionState.Connected, shell.State);
                // Dispose alone, with no Disconnect, must close this second connection, server[1].
                shell.Dispose();
                Wait.Until(() => server[1].Closed);

                using (TelnetShell connected = new TelnetShell("127.0.0.1", server.Port))
                {
                    Assert.Equal(ShellSessionState.Connected, connected.State);
                    // The host-and-port constructor connects at once. Waiting for these bytes from
                    // the client shows its negotiation has started before the using block disposes
                    // it.
                    server[2].WaitFor("\xff\xfd\x01");
                }
                Wait.Until(() => server[2].Closed);
            }
        }

        [Fact]
        public void ConnectAgainGoesThroughTheConstructorsProxy()
        {
            using (TestServer server = new TestServer())
            using (TestProxy proxy = new TestProxy(ProxyType.Socks4))
            using (TelnetShell shell = new TelnetShell("127.0.0.1", server.Port, new WebProxyEx { Server = "127.0.0.1", Port = proxy.Port, ProxyType = ProxyType.Socks4 }, 5000))
            {
                shell.Disconnect();
                // Clearing Request after the constructor's connection lets the NotNull check prove
                // that the parameterless Connect went through the stored proxy again.
                proxy.Request = null;
                shell.Connect();
                Assert.NotNull(proxy.Request);
            }
        }

        [Fact]
        public void PortWithoutServerGivesTelnetException()
        {
            // Connect(host) takes and stores port 23; it goes through a proxy on port 0, where nothing can listen.
            TelnetShell shell = new TelnetShell();
            shell.Proxy = new WebProxyEx { Server = "127.0.0.1", Port = 0, ProxyType = ProxyType.HttpConnect };
            Assert.Throws<TelnetException>(() => shell.Connect("127.0.0.1"));
            Assert.Equal(23, shell.ServerPort);
            Assert.NotEqual(ShellSessionState.Connected, shell.State);
        }

        [Fact]
        public void SecondConnectKeepsTheFirstSession()
        {
            using (TestServer server = new TestServer())
            using (TelnetShell shell = new TelnetShell())
            {
                shell.Connect("127.0.0.1", server.Port);
                // The refused second Connect leaves the first session Connected. The extra socket
                // the server accepted, server[1], is closed while server[0] stays open.
                TelnetException error = Assert.Throws<TelnetException>(() => shell.Connect("127.0.0.1", server.Port));
                Assert.Equal("Already connected to the server.", error.Message);
                Assert.Equal(ShellSessionState.Connected, shell.State);
                Wait.Until(() => server[1].Closed);
                Assert.False(server[0].Closed);

                server[0].Close();
                // After the server drops server[0], the channel has to report Closed before
                // Connect is accepted again; the new session, server[2], then stays open.
                Wait.Until(() => shell.Channel.GetState() == ChannelState.Closed);
                shell.Connect("127.0.0.1", server.Port);
                Assert.False(server[2].Closed);
            }
        }

        [Fact]
        public void ServerNameAndPortRejectBadValuesAndKeepTheOld()
        {
            TelnetShell shell = new TelnetShell();
            shell.ServerName = "example.org";
            shell.ServerPort = 2323;
            // Each bad value throws the named exception type and leaves the earlier values in
            // place. "::1" and 65535 show that an IPv6 literal and the top of the port range are
            // accepted.
            Assert.Throws<ArgumentNullException>(() => shell.ServerName = null);
            Assert.Throws<ArgumentException>(() => shell.ServerName = "   ");
            Assert.Throws<ArgumentException>(() => shell.ServerName = "bad host!");
            Assert.Throws<ArgumentOutOfRangeException>(() => shell.ServerPort = 0);
            Assert.Throws<ArgumentOutOfRangeException>(() => shell.ServerPort = 65536);
            Assert.Equal("example.org", shell.ServerName);
            Assert.Equal(2323, shell.ServerPort);
            shell.ServerName = "::1";
            shell.ServerPort = 65535;
        }

        [Fact]
        public void BeginAndEndConnectAndDisconnectRaiseTheirEvents()
        {
            using (TestServer server = new TestServer())
            using (TelnetShell shell = new TelnetShell())
            {
                IAsyncResult connected = null, disconnected = null;
                shell.ConnectCompleted += (s, e) => connected = e.AsyncResult;
                shell.DisconnectCompleted += (s, e) => disconnected = e.AsyncResult;

                // ConnectCompleted must hand back the very IAsyncResult that BeginConnect
                // returned. EndConnect is still called afterwards to finish the operation.
                IAsyncResult result = shell.BeginConnect("127.0.0.1", server.Port);
                Wait.Until(() => connected != null);
                Assert.Same(result, connected);
                shell.EndConnect(result);
                Assert.Equal(ShellSessionState.Connected, shell.State);

                result = shell.BeginDisconnect();
                Wait.Until(() => disconnected != null);
                shell.EndDisconnect(result);
                Assert.Equal(ShellSessionState.Disconnected, shell.State);
                Wait.Until(() => server[0].Closed);
            }
        }

        [Fact]
        public void EndConnectChecksItsResultAndRethrows()
        {
            TelnetShell shell = new TelnetShell();
            TelnetShell other = new TelnetShell();
            // Port 0 makes this connect fail. The checks then run in order: a null result, a
            // result from another shell, a result passed to the wrong End method, the real
            // EndConnect rethrowing the failure as TelnetException, and a second EndConnect on the
            // same result throwing InvalidOperationException.
            IAsyncResult result = shell.BeginConnect("127.0.0.1", 0, null, null);
            Assert.Throws<ArgumentNullException>(() => shell.EndConnect(null));
            Assert.Throws<ArgumentException>(() => other.EndConnect(result));
            Assert.Throws<ArgumentException>(() => shell.EndDisconnect(result));
            Assert.Throws<TelnetException>(() => shell.EndConnect(result));
            Assert.Throws<InvalidOperationException>(() => shell.EndConnect(result));
        }

        [Fact]
        public void ValidateMethodsFindsEveryMethod()
        {
            foreach (Type type in new[] { typeof(TelnetShell), typeof(TelnetVirtualTerminal), typeof(TelnetTerminalControl) })
            {
                // ValidateMethods is private and static, so it is reached through reflection. A
                // null return from it counts as passing, for each of the three types.
                MethodInfo validate = type.GetMethod("ValidateMethods", BindingFlags.Static | BindingFlags.NonPublic);
                Assert.Null(validate.Invoke(null, null));
            }
        }
    }
}
