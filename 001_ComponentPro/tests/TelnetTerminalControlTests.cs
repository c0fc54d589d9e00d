using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ComponentPro.Net.Terminal;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    /// <summary>
    /// A terminal control that tests can type into.
    /// </summary>
    internal sealed class Terminal : TelnetTerminalControl
    {
        public readonly Form Form = new Form();

        public Terminal()
        {
            Dock = DockStyle.Fill;
            Form.Controls.Add(this);
            Form.ClientSize = new Size(700, 400);
            SynchronizingObject = Form;
            Form.Show();
            Wait.Pump = Application.DoEvents;
        }

        public void Type(string text)
        {
            foreach (char c in text)
            {
                OnKeyPress(new KeyPressEventArgs(c));
            }
        }

        public void Press(Keys key)
        {
            OnKeyDown(new KeyEventArgs(key));
        }

        public TestServer.Peer Connect(TestServer server, int index = 0)
        {
            ServerName = "127.0.0.1";
            ServerPort = server.Port;
            Connect();
            return server[index];
        }

        /// <summary>
        /// Draws the control as the screen shows it.
        /// </summary>
        public Bitmap Picture()
        {
            Application.DoEvents();
            Bitmap bitmap = new Bitmap(Width, Height);
            DrawToBitmap(bitmap, new Rectangle(0, 0, Width, Height));
            return bitmap;
        }

        protected override void Dispose(bool disposing)
        {
            Wait.Pump = null;
            base.Dispose(disposing);
            Form.Dispose();
        }
    }

    public class TelnetTerminalControlTests
    {
        private static int LitPixels(Bitmap bitmap, Rectangle area)
        {
            int lit = 0;
            for (int x = area.Left; x < area.Right; x++)
            {
                for (int y = area.Top; y < area.Bottom; y++)
                {
                    lit += bitmap.GetPixel(x, y).GetBrightness() > 0.5 ? 1 : 0;
                }
            }
            return lit;
        }

        [Fact]
        public void ConnectShowsTheServersOutputAndReportsStatesOnTheFormsThread()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                List<ShellSessionState> states = new List<ShellSessionState>();
                Thread formThread = Thread.CurrentThread;
                terminal.StateChanged += (s, e) =>
                {
                    Assert.Same(formThread, Thread.CurrentThread);
                    Assert.Same(terminal, s);
                    states.Add(e.State);
                };
                Assert.Equal(0, LitPixels(terminal.Picture(), new Rectangle(16, 0, 200, 40)));

                TestServer.Peer peer = terminal.Connect(server);
                peer.Send("hello\r\n\u001b[1mworld");
                Wait.Until(() => terminal.Screen.ToString().StartsWith("hello\nworld"));
                Assert.True(LitPixels(terminal.Picture(), new Rectangle(16, 0, 200, 40)) > 50);

                peer.Close();
                Wait.Until(() => states.Count == 3);
                Assert.Equal(new[] { ShellSessionState.Connecting, ShellSessionState.Connected, ShellSessionState.Disconnected }, states.ToArray());
            }
        }

        [Fact]
        public void TypingSendsTextWithTheChosenNewLine()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                TestServer.Peer peer = terminal.Connect(server);
                terminal.Type("ls\r");
                terminal.NewLineType = TerminalNewLineType.Carriage;
                terminal.Type("x\by\r");
                terminal.Press(Keys.Up);
                terminal.Press(Keys.Left);
                terminal.Press(Keys.ShiftKey);
                peer.WaitFor("ls\r\nx\by\r\u001b[A\u001b[D");
                Assert.EndsWith("ls\r\nx\by\r\u001b[A\u001b[D", peer.Received);
                Assert.Equal("", terminal.Screen.ToString().Trim());
            }
        }

        [Fact]
        public void LocalEchoEncodingAndTerminalNameTakeEffect()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                terminal.LocalEcho = true;
                terminal.TerminalName = "tterm";
                terminal.Encoding = Encoding.UTF8;
                TestServer.Peer peer = terminal.Connect(server);
                peer.Send("\xff\xfd\x18\xff\xfa\x18\x01\xff\xf0");
                peer.WaitFor("\xff\xfb\x18\xff\xfa\x18\x00tterm\xff\xf0");
                Assert.DoesNotContain("\xff\xfd\x01", peer.Received);

                terminal.Type("\u00e9\r");
                peer.WaitFor("\xc3\xa9\r\n");
                peer.Send("\xc3\xa9!");
                Wait.Until(() => terminal.Screen.ToString().StartsWith("\u00e9\n\u00e9!"));
            }
        }

        [Fact]
        public void ScreenWriteWriteLineAndReset()
        {
            using (Terminal terminal = new Terminal())
            {
                terminal.Screen.Write("Session");
                terminal.Screen.WriteLine();
                terminal.Screen.Write("has been closed.");
                Assert.StartsWith("Session\nhas been closed.\n", terminal.Screen.ToString());
                Assert.True(LitPixels(terminal.Picture(), new Rectangle(16, 0, 200, 40)) > 50);
                terminal.Reset();
                Assert.Equal("", terminal.Screen.ToString().Trim());
            }
        }

        [Fact]
        public void ConnectChecksTheServerNameBeforeChangingState()
        {
            using (Terminal terminal = new Terminal())
            {
                bool changed = false;
                terminal.StateChanged += (s, e) => changed = true;
                terminal.ServerName = "  ";
                TelnetException error = Assert.Throws<TelnetException>(() => terminal.Connect());
                Assert.Equal("Hostname cannot be empty.", error.Message);
                terminal.ServerName = "bad host!";
                Assert.Throws<TelnetException>(() => terminal.Connect());
                terminal.ServerName = "localhost";
                terminal.ServerPort = 0;
                Assert.Throws<TelnetException>(() => terminal.Connect());
                Application.DoEvents();
                Assert.False(changed);
                Assert.Equal(ShellSessionState.Disconnected, terminal.State);
            }
        }

        [Fact]
        public void BeginConnectAndBeginDisconnectRaiseTheirEvents()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                terminal.ServerName = "127.0.0.1";
                terminal.ServerPort = server.Port;
                IAsyncResult connected = null, disconnected = null;
                terminal.ConnectCompleted += (s, e) => connected = e.AsyncResult;
                terminal.DisconnectCompleted += (s, e) => disconnected = e.AsyncResult;
                terminal.BeginConnect();
                Wait.Until(() => connected != null);
                terminal.EndConnect(connected);
                Assert.Equal(ShellSessionState.Connected, terminal.State);
                terminal.BeginDisconnect();
                Wait.Until(() => disconnected != null);
                terminal.EndDisconnect(disconnected);
                Wait.Until(() => server[0].Closed);
            }
        }
    }
}
