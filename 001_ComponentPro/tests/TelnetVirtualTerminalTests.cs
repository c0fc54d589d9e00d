/*
 * Tests TelnetVirtualTerminal, the terminal with no window. Against a test server it checks state
 * events, replies to status queries, and that Send and Disconnect return promptly. Most tests feed
 * escape sequences straight to a TerminalScreen through the Screen helper. They then compare
 * ToString, where rows are joined by "\n" and trailing blanks are dropped, or compare cell
 * attributes. The checks cover cursor motion and erasing, graphic rendition, scroll regions with
 * history, auto-wrap and the line-drawing set.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using ComponentPro.Net.Terminal;
using Xunit;

namespace ComponentPro.Telnet.Tests
{
    public class TelnetVirtualTerminalTests
    {
        /// <summary>
        /// By default this gives a 10 by 4 screen with 300 lines of history, with text already
        /// written.
        /// </summary>
        private static TerminalScreen Screen(string text, int columns = 10, int rows = 4, int history = 300)
        {
            TerminalScreen screen = new TelnetVirtualTerminal(columns, rows, history).Screen;
            screen.Write(text);
            return screen;
        }

        private static TelnetVirtualTerminal Connected(TestServer server)
        {
            TelnetVirtualTerminal terminal = new TelnetVirtualTerminal(80, 24);
            terminal.ServerName = "127.0.0.1";
            terminal.ServerPort = server.Port;
            terminal.Connect();
            return terminal;
        }

        [Fact]
        public void ConnectShowsTheServersOutputUntilDisconnect()
        {
            using (TestServer server = new TestServer())
            {
                TelnetVirtualTerminal terminal = new TelnetVirtualTerminal(40, 5);
                terminal.ServerName = "127.0.0.1";
                terminal.ServerPort = server.Port;
                List<ShellSessionState> states = new List<ShellSessionState>();
                terminal.StateChanged += (s, e) => states.Add(e.State);

                terminal.Connect();
                server[0].Send("\x1b[2;3Hhello");
                // ESC [ 2 ; 3 H moves to row 2, column 3, counting from 1, so "hello" starts after
                // two spaces on the second of five rows.
                Wait.Until(() => terminal.Screen.ToString() == "\n  hello\n\n\n");
                terminal.Disconnect();
                // All three states are in the list as soon as Disconnect returns, without any
                // wait.
                Assert.Equal(new[] { ShellSessionState.Connecting, ShellSessionState.Connected, ShellSessionState.Disconnected }, states.ToArray());
                Wait.Until(() => server[0].Closed);

                bool completed = false;
                terminal.ConnectCompleted += (s, e) => completed = true;
                // The parameterless BeginConnect reuses ServerName and ServerPort, and this second
                // session is server[1].
                terminal.EndConnect(terminal.BeginConnect());
                Wait.Until(() => completed);
                Assert.Equal(ShellSessionState.Connected, terminal.State);
                server[1].Send("again");
                Wait.Until(() => terminal.Screen.ToString().Contains("again"));
                terminal.Disconnect();
            }
        }

        [Fact]
        public void ServerClosingTheConnectionEndsTheSession()
        {
            using (TestServer server = new TestServer())
            {
                TelnetVirtualTerminal terminal = Connected(server);
                ShellSessionStateChangedEventArgs change = null;
                terminal.StateChanged += (s, e) => change = e;
                server[0].Close();
                Wait.Until(() => change != null);
                Assert.Equal(ShellSessionState.Connected, change.OldState);
                Assert.Equal(ShellSessionState.Disconnected, terminal.State);
            }
        }

        [Fact]
        public void SendsAndDisconnectDoNotWaitForTheReader()
        {
            using (TestServer server = new TestServer())
            {
                TelnetVirtualTerminal terminal = Connected(server);
                Stopwatch watch = Stopwatch.StartNew();
                // Fifty sends spaced 20 ms apart take about a second. The 5000 ms bound requires
                // that Send does not hold up on the reader, and Disconnect must take under 2000
                // ms.
                for (int i = 0; i < 50; i++)
                {
                    terminal.Send("x");
                    Thread.Sleep(20);
                }
                server[0].WaitFor(new string('x', 50));
                Assert.InRange(watch.ElapsedMilliseconds, 0, 5000);
                watch.Restart();
                terminal.Disconnect();
                Assert.InRange(watch.ElapsedMilliseconds, 0, 2000);
            }
        }

        [Fact]
        public void AnswersStatusQueriesThroughTheChannel()
        {
            using (TestServer server = new TestServer())
            {
                TelnetVirtualTerminal terminal = Connected(server);
                // After "ab" and CR LF the cursor is at row 2, column 1, so the position query
                // gets ESC [ 2 ; 1 R. ESC [ 5 n gets ESC [ 0 n, and ESC [ c gets ESC [ ? 1 ; 2 c.
                server[0].Send("ab\r\n\x1b[6n\x1b[5n\x1b[c");
                server[0].WaitFor("\x1b[2;1R\x1b[0n\x1b[?1;2c");
                terminal.Disconnect();
            }
        }

        [Fact]
        public void CursorMovesAndErases()
        {
            // Row 10 on a 4-row screen is clamped to the last row, so Z lands at row 4, column 7.
            Assert.Equal("abc\n   X\n\n      Z", Screen("abc\u001b[2;4HX\u001b[10;7HZ").ToString());
            // Trace: "c" is written at (2, 3). Three columns left and one row up then reach (1,
            // 1), where "d" replaces "a". Two columns right reach (1, 4) for "e".
            Assert.Equal("db e\n  c\n\n", Screen("ab\u001b[Bc\u001b[3D\u001b[Ad\u001b[2Ce").ToString());
            Assert.Equal("12\n\n\n", Screen("123456\r\n7\u001b[1;3H\u001b[J").ToString());
            // ESC [ J erases from the cursor to the end of the screen. ESC [ 1 J erases from the
            // start through the cursor, so "78" goes and "9" stays.
            Assert.Equal("\n  9\n\n", Screen("123456\r\n789\u001b[2;2H\u001b[1J").ToString());
            Assert.Equal("12\n   456\n\nx", Screen("123456\r\n123456\r\n123456\r\nx\u001b[1;3H\u001b[K\u001b[2;3H\u001b[1K\u001b[3;3H\u001b[2K").ToString());
            // ESC [ 2 X blanks two cells in place, ESC [ 2 P deletes two and shifts the rest left,
            // and ESC [ 2 @ inserts two blanks.
            Assert.Equal("1  456\n1456\n1  23456\n", Screen("123456\u001b[1;2H\u001b[2X\r\n123456\u001b[2;2H\u001b[2P\r\n123456\u001b[3;2H\u001b[2@").ToString());
            // Deleting and inserting lines also return the cursor to column 1, so "x" overwrites
            // "c" after ESC [ M. After ESC [ L, "x" sits on the new blank row above "b".
            Assert.Equal("a\nx\n\n", Screen("a\r\nb\r\nc\u001b[2;2H\u001b[Mx").ToString());
            Assert.Equal("a\nx\nb\n", Screen("a\r\nb\u001b[2;2H\u001b[Lx").ToString());
            // ESC 7 saves the cursor right after "a", and ESC 8 brings "b" back there.
            Assert.Equal("ab\n\n  x\n", Screen("a\u001b7\u001b[3;3Hx\u001b8b").ToString());
            // A tab moves to the next eight-column stop, so "b" is in column 9.
            Assert.Equal("a       b", Screen("a\tb").ToString().Split('\n')[0]);
        }

        [Fact]
        public void GraphicRenditionSetsCellAttributes()
        {
            TerminalScreen screen = Screen("\u001b[1;4;31;42ma\u001b[7;39mb\u001b[0mc\u001b[38;5;4;48;5;200md\u001b[22;24;27;49me\u001b[38;2;0;1;7mf\r\n\u001b[44m\u001b[K");
            TerminalScreen.Cell[] line = screen.GetLine(0);
            // Attributes hold the foreground in the low four bits and the background shifted left
            // by 4, stored as the ANSI colour plus one with 0 as default. So red 31 gives 2 and
            // green 42 gives 3 << 4. 39 resets only the foreground, 0 resets everything, 48;5;200
            // and the 38;2 form leave index 5 and 0 unchanged, and ESC [ K fills with the current
            // background, blue 44, giving 5 << 4.
            Assert.Equal(TerminalScreen.Bold | TerminalScreen.Underline | 2 | (3 << 4), line[0].Attributes);
            Assert.Equal(TerminalScreen.Bold | TerminalScreen.Underline | TerminalScreen.Reverse | (3 << 4), line[1].Attributes);
            Assert.Equal(0, line[2].Attributes);
            Assert.Equal(5, line[3].Attributes);
            Assert.Equal(5, line[4].Attributes);
            Assert.Equal(5, line[5].Attributes);
            Assert.Equal(5 << 4, screen.GetLine(1)[9].Attributes);
        }

        [Fact]
        public void ScrollRegionScrollsOnlyItsLinesAndTheHistoryKeepsItsCapacity()
        {
            // With history capacity 2, the line feed at the region's bottom and the reverse index
            // at its top scroll only rows 2 and 3, and "z" is pushed out. Lines scrolled out of a
            // region are not added to history.
            TerminalScreen screen = Screen("top\u001b[2;3r\u001b[3;1Hx\nz\u001b[4;1Hbottom\u001bM\u001b[2;1H\u001bMy", 10, 4, 2);
            Assert.Equal("top\ny\nx\nbottom", screen.ToString());
            Assert.Equal(0, screen.HistoryLength);

            // ESC [ r restores the full screen. Three line feeds from the last row push "top", "y"
            // and "x" into history, but only the newest two are kept, and GetLine(-1) is the most
            // recent.
            screen.Write("\u001b[r\u001b[4;1H\r\n1\r\n2\r\n3");
            Assert.Equal("bottom\n1\n2\n3", screen.ToString());
            Assert.Equal(2, screen.HistoryLength);
            Assert.Equal("x", TerminalScreen.LineText(screen.GetLine(-1)));
            Assert.Equal("y", TerminalScreen.LineText(screen.GetLine(-2)));
        }

        [Fact]
        public void AutoWrapMovesToTheNextLineOnlyWhenOn()
        {
            // On a 4-column screen "e" wraps to the next row. Exactly filling a row does not start
            // a new one. With ESC [ ? 7 l, later characters overwrite the last column. An SGR
            // between the fourth and fifth characters keeps the pending wrap.
            Assert.Equal("abcd\nef\n", Screen("abcdef", 4, 3).ToString());
            Assert.Equal("abcd\n\n", Screen("abcd", 4, 3).ToString());
            Assert.Equal("abcf\n\n", Screen("\u001b[?7labcdef", 4, 3).ToString());
            Assert.Equal("abcd\ne\n", Screen("abcd\u001b[0me", 4, 3).ToString());
        }

        [Fact]
        public void LineDrawingSetDrawsBoxesUntilAsciiReturns()
        {
            // ESC ( 0 puts line drawing into G0, so l, q and k draw a box top, and ESC ( B returns
            // to ASCII for the plain q. ESC ) 0 puts it into G1, 0x0E switches to G1 for the │,
            // and 0x0F switches back for the plain x.
            Assert.Equal("\u250c\u2500\u2510q\u2502x", Screen("\u001b(0lqk\u001b(Bq\u001b)0\u000ex\u000fx").ToString().Split('\n')[0]);
        }
    }
}
