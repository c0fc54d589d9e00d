/*
 * Drives TelnetTerminalControl inside a real, shown Windows Forms window. The Terminal subclass
 * hosts the control in its own Form, feeds it key and mouse input through the protected On…
 * handlers, and draws it to a bitmap so tests can check pixels. The tests cover state events on
 * the form's thread, what typing and special keys send in each mode, local echo and encoding,
 * writing to the screen, colours and cursors, clipboard selection, sizing and window-size replies,
 * saving in several formats, and recording. Terminal sets Wait.Pump to Application.DoEvents while
 * it lives and back to null when disposed.
 */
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
        /// <summary>
        /// The form owns the control and is disposed after it in Dispose.
        /// </summary>
        public readonly Form Form = new Form();

        public Terminal()
        {
            Dock = DockStyle.Fill;
            Form.Controls.Add(this);
            Form.ClientSize = new Size(700, 400);
            // With the form as SynchronizingObject, the control raises its events on the form's
            // thread, which the StateChanged handler in the first test asserts.
            SynchronizingObject = Form;
            // The form is shown so that the docked control is laid out at the 700 by 400 client
            // size before tests draw or measure it.
            Form.Show();
            Wait.Pump = Application.DoEvents;
        }

        public void Type(string text)
        {
            // Each character goes through OnKeyPress on its own, so "\r" and "\b" arrive just as
            // the Enter and Backspace characters would.
            foreach (char c in text)
            {
                OnKeyPress(new KeyPressEventArgs(c));
            }
        }

        public void Press(Keys key)
        {
            // Only OnKeyDown is raised, which suits keys with no character such as arrows and
            // function keys. Modifiers ride in the Keys value, as in Keys.F1 | Keys.Control.
            OnKeyDown(new KeyEventArgs(key));
        }

        /// <summary>
        /// Gets the middle of a cell in the control's pixels.
        /// </summary>
        public Point Cell(int column, int row)
        {
            // GetSize(1, 1) is one cell in pixels. For example, with 8 by 16 cells, Cell(6, 0)
            // gives (6*8+4, 0*16+8) = (52, 8).
            Size cell = GetSize(1, 1);
            return new Point(column * cell.Width + cell.Width / 2, row * cell.Height + cell.Height / 2);
        }

        public void Mouse(string action, MouseButtons button, Point at)
        {
            // The event has a click count of 1 and no wheel delta. An action string other than
            // "down", "move" or "up" does nothing.
            MouseEventArgs e = new MouseEventArgs(button, 1, at.X, at.Y, 0);
            if (action == "down") OnMouseDown(e);
            if (action == "move") OnMouseMove(e);
            if (action == "up") OnMouseUp(e);
        }

        public TestServer.Peer Connect(TestServer server, int index = 0)
        {
            ServerName = "127.0.0.1";
            ServerPort = server.Port;
            Connect();
            // index picks which server peer to return. The first connection a test makes is peer
            // 0.
            return server[index];
        }

        /// <summary>
        /// Draws the control as the screen shows it.
        /// </summary>
        public Bitmap Picture()
        {
            // Pending messages are processed first so that the drawing reflects the latest screen
            // and property changes.
            Application.DoEvents();
            Bitmap bitmap = new Bitmap(Width, Height);
            DrawToBitmap(bitmap, new Rectangle(0, 0, Width, Height));
            return bitmap;
        }

        protected override void Dispose(bool disposing)
        {
            // Pump is cleared before the control, and then its form, are disposed.
            Wait.Pump = null;
            base.Dispose(disposing);
            Form.Dispose();
        }
    }

    public class TelnetTerminalControlTests
    {
        /// <summary>
        /// Counts the pixels in area whose brightness is above 0.5, which picks out the light
        /// default text on the dark default background. area must lie inside the bitmap, or
        /// GetPixel throws.
        /// </summary>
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
                // The strip from x 16 to 216 and y 0 to 40 is fully dark before connecting. After
                // the server's text arrives, more than 50 of its pixels must be lit.
                Assert.Equal(0, LitPixels(terminal.Picture(), new Rectangle(16, 0, 200, 40)));

                TestServer.Peer peer = terminal.Connect(server);
                peer.Send("hello\r\n\u001b[1mworld");
                Wait.Until(() => terminal.Screen.ToString().StartsWith("hello\nworld"));
                Assert.True(LitPixels(terminal.Picture(), new Rectangle(16, 0, 200, 40)) > 50);

                peer.Close();
                // The server closing its end must give the third state, Disconnected, after
                // Connecting and Connected.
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
                // By default a typed "\r" is sent as "\r\n". After NewLineType is set to Carriage,
                // "\r" goes out alone, and "\b" is passed through as it is.
                terminal.Type("ls\r");
                terminal.NewLineType = TerminalNewLineType.Carriage;
                terminal.Type("x\by\r");
                // Up and Left send ESC [ A and ESC [ D. ShiftKey alone adds nothing to the
                // expected stream. Without local echo, nothing typed reaches the screen, as the
                // Trim check shows.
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
                // These are set before connecting. The server's request is answered with "tterm"
                // as set here, and with local echo on, the sequence a TelnetShell sends when it
                // connects is never sent.
                terminal.LocalEcho = true;
                terminal.TerminalName = "tterm";
                terminal.Encoding = Encoding.UTF8;
                TestServer.Peer peer = terminal.Connect(server);
                peer.Send("\xff\xfd\x18\xff\xfa\x18\x01\xff\xf0");
                peer.WaitFor("\xff\xfb\x18\xff\xfa\x18\x00tterm\xff\xf0");
                Assert.DoesNotContain("\xff\xfd\x01", peer.Received);

                // With UTF8 as the encoding, é goes out as the two bytes C3 A9 followed by "\r\n".
                // Local echo also puts it on the screen, ahead of the server's own "é!".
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
                // Screen.Write works with no connection. WriteLine adds a break that ToString
                // shows as "\n".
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
                // A blank name, an invalid name and port 0 all make Connect throw TelnetException
                // before any StateChanged is raised. The control's ServerPort setter accepts 0,
                // whereas TelnetShell's setter rejects it. DoEvents lets any event posted to the
                // form run before the check.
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
                // The return values of BeginConnect and BeginDisconnect are not kept, so the
                // IAsyncResult for each End call comes from its completion event.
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
    
        [Fact]
        public void KeysSendWhatTheirModesSay()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                TestServer.Peer peer = terminal.Connect(server);
                // The first Up, in normal mode, sends ESC [ A. After the server's ESC [ ?1 h,
                // Screen.ApplicationCursorKeys is on and Up sends ESC O A. Setting CursorKeys to
                // Normal or Application then overrides that for Down (ESC [ B) and Right (ESC O
                // C).
                terminal.Press(Keys.Up);
                peer.Send("\u001b[?1h");
                Wait.Until(() => terminal.Screen.ApplicationCursorKeys);
                terminal.Press(Keys.Up);
                terminal.CursorKeys = TerminalCursorKeys.Normal;
                terminal.Press(Keys.Down);
                terminal.CursorKeys = TerminalCursorKeys.Application;
                terminal.Press(Keys.Right);
                // Home and End send ESC [ 1 ~ and ESC [ 4 ~ by default, and ESC [ H and ESC O w
                // under Rxvt. Backspace sends "\b" until BackspaceKey is Delete, after which it
                // sends 0x7F.
                terminal.Press(Keys.Home);
                terminal.Press(Keys.End);
                terminal.HomeAndEndKeys = TerminalHomeAndEndKeys.Rxvt;
                terminal.Press(Keys.Home);
                terminal.Press(Keys.End);
                terminal.Type("\b");
                terminal.BackspaceKey = TerminalBackspaceKey.Delete;
                terminal.Type("\b");
                string expected = "\u001b[A\u001bOA\u001b[B\u001bOC\u001b[1~\u001b[4~\u001b[H\u001bOw\b\x7f";
                peer.WaitFor(expected);

                // There is one entry per TerminalKeysMode value from 0 to 7, cast in order. Each
                // holds what F1, F5, F12 and Ctrl+F1 send in that mode. Only mode 0 makes Ctrl+F1
                // differ from F1, adding ";5".
                string[] functionKeys =
                {
                    "\u001b[11~\u001b[15~\u001b[24~\u001b[11;5~", "\u001b[11~\u001b[15~\u001b[24~\u001b[11~",
                    "\u001b[[A\u001b[[E\u001b[24~\u001b[[A", "\u001bOP\u001b[15~\u001b[24~\u001bOP",
                    "\u001b[11~\u001b[15~\u001b[24~\u001b[11~", "\u001bOP\u001bOT\u001bO[\u001bOP",
                    "\u001b[M\u001b[Q\u001b[X\u001b[M", "\u001bP\u001b[15~\u001b[24~\u001bP"
                };
                for (int mode = 0; mode < functionKeys.Length; mode++)
                {
                    terminal.KeysMode = (TerminalKeysMode)mode;
                    terminal.Press(Keys.F1);
                    terminal.Press(Keys.F5);
                    terminal.Press(Keys.F12);
                    terminal.Press(Keys.F1 | Keys.Control);
                    // expected keeps growing, so the final WaitFor and EndsWith cover every key
                    // sent since connecting.
                    expected += functionKeys[mode];
                }
                peer.WaitFor(expected);
                Assert.EndsWith(expected, peer.Received);
            }
        }

        [Fact]
        public void AppearanceChoosesTheColoursCursorAndPointers()
        {
            using (Terminal terminal = new Terminal())
            {
                // A full block fills cell (0, 0) with the foreground colour and moves the cursor
                // to cell (1, 0). Text and cursor can then be sampled apart, while cell (5, 5)
                // stays blank background.
                terminal.Screen.Write("\u2588");
                Point text = terminal.Cell(0, 0), cursor = terminal.Cell(1, 0), blank = terminal.Cell(5, 5);
                Size cell = terminal.GetSize(1, 1);
                // Redraws the control on each call and scans the whole cell around the given
                // centre for an exact ARGB match.
                Func<Point, Color, bool> has = (at, color) =>
                {
                    Bitmap picture = terminal.Picture();
                    for (int x = at.X - cell.Width / 2; x < at.X + cell.Width / 2; x++)
                        for (int y = at.Y - cell.Height / 2; y < at.Y + cell.Height / 2; y++)
                            if (picture.GetPixel(x, y).ToArgb() == color.ToArgb()) return true;
                    return false;
                };
                // The default foreground and the default block cursor are both (229, 229, 229).
                Assert.True(has(text, Color.FromArgb(229, 229, 229)));
                Assert.True(has(cursor, Color.FromArgb(229, 229, 229)));

                // The index properties pick from the default palette: Green, Blue and Red give (0,
                // 205, 0), (0, 0, 238) and (205, 0, 0). A block cursor's centre pixel must be
                // exactly its colour.
                terminal.ForeColorIndex = (int)TerminalDefaultColor.Green;
                terminal.BackColorIndex = (int)TerminalDefaultColor.Blue;
                terminal.NormalCursorColorIndex = (int)TerminalDefaultColor.Red;
                Assert.True(has(text, Color.FromArgb(0, 205, 0)));
                Assert.True(has(blank, Color.FromArgb(0, 0, 238)));
                Assert.Equal(Color.FromArgb(205, 0, 0).ToArgb(), terminal.Picture().GetPixel(cursor.X, cursor.Y).ToArgb());

                // As an underline, the cursor leaves its centre in the background blue and paints
                // the cell's bottom pixel row, cursor.Y + cell.Height / 2 - 1, red.
                terminal.CursorStyles = TerminalCursorStyles.Underline;
                Assert.Equal(Color.FromArgb(0, 0, 238).ToArgb(), terminal.Picture().GetPixel(cursor.X, cursor.Y).ToArgb());
                Assert.Equal(Color.FromArgb(205, 0, 0).ToArgb(), terminal.Picture().GetPixel(cursor.X, cursor.Y + cell.Height / 2 - 1).ToArgb());

                // CursorText is the pointer shown over a text cell. CursorMouse is the pointer
                // shown at the control's bottom-right pixel.
                terminal.CursorText = Cursors.Cross;
                terminal.CursorMouse = Cursors.Hand;
                terminal.Mouse("move", MouseButtons.None, text);
                Assert.Same(Cursors.Cross, terminal.Cursor);
                terminal.Mouse("move", MouseButtons.None, new Point(terminal.Width - 1, terminal.Height - 1));
                Assert.Same(Cursors.Hand, terminal.Cursor);
            }
        }

        [Fact]
        public void ClipboardCopiesTheSelectionAndPastesToTheServer()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                TestServer.Peer peer = terminal.Connect(server);
                terminal.Screen.Write("hello world\r\nsecond line");
                // Dragging from (6, 0) to (5, 1) takes "world" and "second", end cell included.
                // The copy joins rows with Environment.NewLine and drops the blank cells after
                // "world".
                terminal.Mouse("down", MouseButtons.Left, terminal.Cell(6, 0));
                terminal.Mouse("move", MouseButtons.Left, terminal.Cell(5, 1));
                terminal.Mouse("up", MouseButtons.Left, terminal.Cell(5, 1));
                Assert.Equal("world" + Environment.NewLine + "second", Clipboard.GetText());

                // Releasing the right button pastes the clipboard to the server, and Shift+Insert
                // pastes it again, so the selection arrives twice.
                terminal.Mouse("up", MouseButtons.Right, terminal.Cell(0, 0));
                terminal.Press(Keys.Insert | Keys.Shift);
                peer.WaitFor("world" + Environment.NewLine + "second" + "world" + Environment.NewLine + "second");

                // Dragged past the top left corner, the selection ends in the first cell.
                terminal.Mouse("down", MouseButtons.Left, terminal.Cell(4, 1));
                // A point outside the control clamps to cell (0, 0). The selection then runs
                // backwards from "n" at (4, 1) to the top-left corner.
                terminal.Mouse("move", MouseButtons.Left, new Point(-50, -50));
                terminal.Mouse("up", MouseButtons.Left, new Point(-50, -50));
                Assert.Equal("hello world" + Environment.NewLine + "secon", Clipboard.GetText());

                // With both switches off, the drag leaves the clipboard as it was and the right
                // click sends nothing. So "!" is the next thing the server gets after "second".
                terminal.AllowCopyingToClipboard = false;
                terminal.AllowPastingFromClipboard = false;
                terminal.Mouse("down", MouseButtons.Left, terminal.Cell(0, 0));
                terminal.Mouse("move", MouseButtons.Left, terminal.Cell(4, 0));
                terminal.Mouse("up", MouseButtons.Left, terminal.Cell(4, 0));
                terminal.Mouse("up", MouseButtons.Right, terminal.Cell(0, 0));
                terminal.Type("!");
                peer.WaitFor("!");
                Assert.EndsWith("second!", peer.Received);
                Assert.Equal("hello world" + Environment.NewLine + "secon", Clipboard.GetText());
            }
        }

        [Fact]
        public void SizeFitsTheGridResizesAndReportsRemoteRequests()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                // Eighty Ms fill the first row. The rightmost lit pixel in that row must fall
                // between the widths of 79 and 80 cells, so GetSize agrees with how cells are
                // drawn.
                terminal.Screen.Write(new string('M', 80));
                Bitmap picture = terminal.Picture();
                int right = 0;
                for (int x = 0; x < picture.Width; x++)
                    for (int y = 0; y < terminal.GetSize(1, 1).Height; y++)
                        if (picture.GetPixel(x, y).GetBrightness() > 0.5) right = x;
                Assert.InRange(right, terminal.GetSize(79, 1).Width, terminal.GetSize(80, 1).Width);

                List<Size> requests = new List<Size>();
                terminal.RemoteResize += (s, e) => requests.Add(new Size(e.Columns, e.Rows));
                TestServer.Peer peer = terminal.Connect(server);
                // After the server's request, the first window-size reply holds 0x50 and 0x18,
                // which are 80 and 24. SetSize(100, 30) then sends an unasked reply with 0x64 and
                // 0x1e, which are 100 and 30.
                peer.Send("\xff\xfd\x1f");
                peer.WaitFor("\xff\xfa\x1f\x00\x50\x00\x18\xff\xf0");
                terminal.SetSize(100, 30);
                peer.WaitFor("\xff\xfa\x1f\x00\x64\x00\x1e\xff\xf0");
                Assert.Equal(100, terminal.Columns);
                Assert.Equal(30, terminal.Rows);
                // Widening keeps the existing text, so row 0 still holds the 80 Ms.
                Assert.StartsWith(new string('M', 80) + "\n", terminal.Screen.ToString());

                // ESC [ ? 3 h asks for 132 columns, and ESC [ ? 3 l asks for 80, each keeping the
                // current 30 rows. ESC [ 8 ; 40 ; 90 t gives rows before columns, so it is
                // reported as Size(90, 40).
                peer.Send("\u001b[?3h\u001b[8;40;90t\u001b[?3l");
                Wait.Until(() => requests.Count == 3);
                Assert.Equal(new[] { new Size(132, 30), new Size(90, 40), new Size(80, 30) }, requests.ToArray());
            }
        }

        [Fact]
        public void SaveWritesTheScreenInEachFormat()
        {
            using (Terminal terminal = new Terminal())
            {
                terminal.Screen.Write("\u001b[1;31mred\u001b[0m <plain>");
                string file = System.IO.Path.GetTempFileName();
                // Unknown with a ".png" name must produce PNG, so Unknown takes its format from
                // the extension. Every image must be GetSize(80, 24), the grid's size, not the
                // control's.
                var images = new Dictionary<TerminalCaptureFileFormat, System.Drawing.Imaging.ImageFormat>
                {
                    { TerminalCaptureFileFormat.BMP, System.Drawing.Imaging.ImageFormat.Bmp },
                    { TerminalCaptureFileFormat.GIF, System.Drawing.Imaging.ImageFormat.Gif },
                    { TerminalCaptureFileFormat.JPEG, System.Drawing.Imaging.ImageFormat.Jpeg },
                    { TerminalCaptureFileFormat.PNG, System.Drawing.Imaging.ImageFormat.Png },
                    { TerminalCaptureFileFormat.TIFF, System.Drawing.Imaging.ImageFormat.Tiff },
                    { TerminalCaptureFileFormat.Unknown, System.Drawing.Imaging.ImageFormat.Png }
                };
                foreach (var format in images)
                {
                    string name = format.Key == TerminalCaptureFileFormat.Unknown ? file + ".png" : file;
                    terminal.Save(name, format.Key);
                    // Image.FromFile keeps the file open until it is disposed. The using block
                    // releases it before the next Save overwrites the same path.
                    using (Image image = Image.FromFile(name))
                    {
                        Assert.Equal(format.Value.Guid, image.RawFormat.Guid);
                        Assert.Equal(terminal.GetSize(80, 24), image.Size);
                    }
                }

                // In HTML, each run of equal attributes becomes a span with hex colours, so bold
                // red is #cd0000 with font-weight bold, and text is escaped as &lt;plain&gt;. The
                // ".ans" save writes ANSI text: each run starts with ESC [ 0 plus its attributes,
                // and rows end in CR LF.
                terminal.Save(file, TerminalCaptureFileFormat.HTML);
                Assert.Contains("<span style=\"color:#cd0000;background-color:#000000;font-weight:bold\">red</span>" +
                                "<span style=\"color:#e5e5e5;background-color:#000000\"> &lt;plain&gt; ", System.IO.File.ReadAllText(file));
                terminal.Save(file + ".ans", TerminalCaptureFileFormat.Unknown);
                Assert.StartsWith("\u001b[0;1;31mred\u001b[0m <plain>\u001b[0m\r\n\u001b[0m\u001b[0m\r\n",
                                  System.IO.File.ReadAllText(file + ".ans"));
            }
        }

        [Fact]
        public void RecordingWritesWhatTheServerSendsUntilStopped()
        {
            using (TestServer server = new TestServer())
            using (Terminal terminal = new Terminal())
            {
                // StopRecording with no recording active must not throw.
                terminal.StopRecording(true);
                TestServer.Peer peer = terminal.Connect(server);
                System.IO.StringWriter writer = new System.IO.StringWriter();
                // The recording holds the server's raw stream, escape sequences included, not the
                // screen text.
                terminal.StartRecording(writer);
                peer.Send("\u001b[1mbold\u001b[0m\r\n");
                Wait.Until(() => writer.ToString() == "\u001b[1mbold\u001b[0m\r\n");
                // With false the writer stays open, so "open" can still be written, and "after",
                // which arrives later, is not recorded. With true the writer is closed, so the
                // final Write throws ObjectDisposedException.
                terminal.StopRecording(false);
                writer.Write("open");
                peer.Send("after");
                Wait.Until(() => terminal.Screen.ToString().Contains("after"));
                Assert.Equal("\u001b[1mbold\u001b[0m\r\nopen", writer.ToString());

                terminal.StartRecording(writer);
                terminal.StopRecording(true);
                Assert.Throws<ObjectDisposedException>(() => writer.Write("closed"));
            }
        }
    }
}
