using ComponentPro.Net;
using ComponentPro.Net.Terminal;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    public class TelnetChannelTests
    {
        private const string Iac = "\xff";

        private static string ReceiveAll(TelnetChannel channel, int length)
        {
            byte[] buffer = new byte[64];
            int received = 0;
            while (received < length)
            {
                received += channel.Receive(buffer, received, buffer.Length - received);
            }
            return TestServer.Latin1.GetString(buffer, 0, received);
        }

        [Fact]
        public void NegotiatesOptionsAsWritten()
        {
            using (TestServer server = new TestServer())
            {
                TerminalOptions options = new TerminalOptions { TerminalName = "tterm", BreakSequence = BreakSequence.IAC_INTERRUPT_PROCESS };
                TelnetChannel channel = new TelnetChannel(null, "127.0.0.1", server.Port, 5000, TerminalEmulation.Vt100, options, 80, 24);
                TestServer.Peer peer = server[0];
                peer.WaitFor(Iac + "\xfd\x01");
                peer.Send(Iac + "\xfd\x18" + Iac + "\xfa\x18\x01" + Iac + "\xf0" + Iac + "\xfd\x1f" +
                          Iac + "\xfd\x20" + Iac + "\xfa\x20\x01" + Iac + "\xf0" +
                          Iac + "\xfb\x01" + Iac + "\xfb\x00" + Iac + "\xfb\x03" + Iac + "\xfd\x63" + Iac + "\xfb\x63" +
                          "a" + Iac + Iac + "b" + Iac + "\xf7" + "c");

                Assert.Equal("a\xff" + "b\x7f" + "c", ReceiveAll(channel, 5));
                string expected = Iac + "\xfd\x01" +
                                  Iac + "\xfb\x18" + Iac + "\xfa\x18\x00tterm" + Iac + "\xf0" +
                                  Iac + "\xfb\x1f" + Iac + "\xfa\x1f\x00\x50\x00\x18" + Iac + "\xf0" +
                                  Iac + "\xfb\x20" + Iac + "\xfa\x20\x00" + "38400,38400" + Iac + "\xf0" +
                                  Iac + "\xfd\x00" + Iac + "\xfd\x03" + Iac + "\xfc\x63" + Iac + "\xfe\x63";
                peer.WaitFor(expected);
                Assert.Equal(expected, peer.Received);

                // A subnegotiation split across two reads is still answered; the break is IAC IP.
                peer.Send(Iac + "\xfa\x18");
                channel.Poll(1000000);
                peer.Send("\x01" + Iac + "\xf0" + "d");
                Assert.Equal("d", ReceiveAll(channel, 1));
                channel.SendBreak(0);
                expected += Iac + "\xfa\x18\x00tterm" + Iac + "\xf0" + Iac + "\xf4";
                peer.WaitFor(expected);
                Assert.Equal(expected, peer.Received);
                channel.Close();
            }
        }

        [Fact]
        public void LocalEchoRefusesTheServersEcho()
        {
            using (TestServer server = new TestServer())
            {
                TerminalOptions options = new TerminalOptions { LocalEcho = true };
                TelnetChannel channel = new TelnetChannel(null, "127.0.0.1", server.Port, 5000, TerminalEmulation.Vt100, options, 80, 24);
                server[0].Send(Iac + "\xfb\x01" + Iac + "\xfd\x18" + Iac + "\xfa\x18\x01" + Iac + "\xf0" + "x");
                Assert.Equal("x", ReceiveAll(channel, 1));
                string expected = Iac + "\xfe\x01" + Iac + "\xfb\x18" + Iac + "\xfa\x18\x00" + TelnetChannel.DefaultTerminalName + Iac + "\xf0";
                server[0].WaitFor(expected);
                Assert.Equal(expected, server[0].Received);
                channel.Close();
            }
        }
    }
}
