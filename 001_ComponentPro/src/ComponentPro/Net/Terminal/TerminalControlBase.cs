using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace ComponentPro.Net.Terminal
{
    /// <summary>
    /// Base of the terminal controls: shows the screen of a terminal session in a fixed-pitch font and
    /// sends what the user types to the server.
    /// </summary>
    public abstract class TerminalControlBase : Control
    {
        private sealed class Session : VirtualTerminalBase
        {
            public Session()
                : base(80, 24)
            {
            }
        }

        /// <summary>
        /// The eight colours of the SGR sequences, in the order of <see cref="TerminalDefaultColor"/>.
        /// </summary>
        internal static readonly Color[] Palette =
        {
            Color.FromArgb(0, 0, 0), Color.FromArgb(205, 0, 0), Color.FromArgb(0, 205, 0), Color.FromArgb(205, 205, 0),
            Color.FromArgb(0, 0, 238), Color.FromArgb(205, 0, 205), Color.FromArgb(0, 205, 205), Color.FromArgb(229, 229, 229)
        };

        private readonly Session _session = new Session();
        private readonly Font _terminalFont = new Font(FontFamily.GenericMonospace, 10f);
        private readonly Font _boldFont;
        private readonly SizeF _cellSize;
        private int _redrawPending;
        private int _foreColorIndex = (int)TerminalDefaultColor.White;
        private int _backColorIndex = (int)TerminalDefaultColor.Black;
        private TerminalNewLineType _newLineType;

        protected TerminalControlBase()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
                     ControlStyles.UserPaint | ControlStyles.Selectable, true);
            _boldFont = new Font(_terminalFont, FontStyle.Bold);
            using (Bitmap bitmap = new Bitmap(1, 1))
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                SizeF size = graphics.MeasureString("MMMMMMMMMM", _terminalFont, PointF.Empty, StringFormat.GenericTypographic);
                _cellSize = new SizeF(size.Width / 10, _terminalFont.GetHeight(graphics));
            }
            _session.StateChanged += SessionStateChanged;
            _session.Screen.Changed += ScreenChanged;
        }

        /// <summary>
        /// Occurs when <see cref="State"/> changes; raised through <see cref="SynchronizingObject"/> when it is set.
        /// </summary>
        public event EventHandler<ShellSessionStateChangedEventArgs> StateChanged;

        #region Session

        [Browsable(false)]
        public ShellSessionState State
        {
            get { return _session.State; }
        }

        [Category("Behavior")]
        [Description("The time, in milliseconds, that connecting and sending may take.")]
        public int Timeout
        {
            get { return _session.Timeout; }
            set { _session.Timeout = value; }
        }

        [Browsable(false)]
        public ISynchronizeInvoke SynchronizingObject
        {
            get { return _session.SynchronizingObject; }
            set { _session.SynchronizingObject = value; }
        }

        [Browsable(false)]
        public int Columns
        {
            get { return _session.Columns; }
        }

        [Browsable(false)]
        public int Rows
        {
            get { return _session.Rows; }
        }

        [Browsable(false)]
        public TerminalOptions TerminalBuffer
        {
            get { return _session.TerminalBuffer; }
        }

        [Browsable(false)]
        public TerminalScreen Screen
        {
            get { return _session.Screen; }
        }

        protected void SetState(ShellSessionState state)
        {
            _session.SetState(state);
        }

        internal void ConnectProcessor(TelnetChannelBase channel)
        {
            _session.ConnectProcessor(channel);
        }

        internal void EndFailedConnect()
        {
            _session.EndFailedConnect();
        }

        /// <summary>
        /// Closes the session, if any, and sets the state to Disconnected.
        /// </summary>
        public void Close()
        {
            _session.Close();
        }

        private void SessionStateChanged(object sender, ShellSessionStateChangedEventArgs e)
        {
            EventHandler<ShellSessionStateChangedEventArgs> handler = StateChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _session.Close();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Terminal settings

        [Category("Behavior")]
        [Description("The terminal type sent to the server.")]
        public string TerminalName
        {
            get { return TerminalBuffer.TerminalName; }
            set { TerminalBuffer.TerminalName = value; }
        }

        [Category("Behavior")]
        [Description("What the Enter key sends.")]
        public TerminalNewLineType NewLineType
        {
            get { return _newLineType; }
            set { _newLineType = value; }
        }

        [Category("Behavior")]
        [Description("Whether typed text is shown by the terminal rather than echoed by the server.")]
        public bool LocalEcho
        {
            get { return TerminalBuffer.LocalEcho; }
            set { TerminalBuffer.LocalEcho = value; }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Encoding Encoding
        {
            get { return _session.Encoding; }
            set { _session.Encoding = value; }
        }

        /// <summary>
        /// Clears the screen and sets its modes back to their defaults.
        /// </summary>
        public void Reset()
        {
            Screen.Reset();
        }

        #endregion

        #region Keyboard

        protected override bool IsInputKey(Keys keyData)
        {
            return true;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus();
            base.OnMouseDown(e);
        }

        /// <summary>
        /// Sends the keys that give no character.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            string sequence = KeySequence(e.KeyCode);
            if (sequence != null)
            {
                SendInput(sequence);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Sends the typed characters; Enter as <see cref="NewLineType"/> says.
        /// </summary>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            string text;
            if (e.KeyChar == '\r')
            {
                text = _newLineType == TerminalNewLineType.Carriage ? "\r" : "\r\n";
            }
            else
            {
                text = e.KeyChar.ToString();
            }
            SendInput(text);
            if (LocalEcho)
            {
                Screen.Write(e.KeyChar == '\r' ? "\r\n" : text);
            }
            e.Handled = true;
        }

        private string KeySequence(Keys key)
        {
            switch (key)
            {
                case Keys.Up:
                    return "\x1b[A";
                case Keys.Down:
                    return "\x1b[B";
                case Keys.Right:
                    return "\x1b[C";
                case Keys.Left:
                    return "\x1b[D";
                default:
                    return null;
            }
        }

        private void SendInput(string text)
        {
            _session.Send(text);
        }

        #endregion

        #region Drawing

        private void ScreenChanged(object sender, EventArgs e)
        {
            if (IsHandleCreated && Interlocked.Exchange(ref _redrawPending, 1) == 0)
            {
                BeginInvoke(new MethodInvoker(Redraw));
            }
        }

        private void Redraw()
        {
            _redrawPending = 0;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            DrawScreen(e.Graphics);
        }

        private Color ColorOf(int index, int defaultIndex)
        {
            return Palette[index == 0 ? defaultIndex : index - 1];
        }

        /// <summary>
        /// Draws the screen, its text in runs of cells that look the same, and the cursor.
        /// </summary>
        private void DrawScreen(Graphics graphics)
        {
            TerminalScreen screen = Screen;
            graphics.Clear(Palette[_backColorIndex]);
            lock (screen.SyncRoot)
            {
                for (int row = 0; row < screen.Rows; row++)
                {
                    TerminalScreen.Cell[] line = screen.GetLine(row);
                    int start = 0;
                    for (int column = 1; column <= line.Length; column++)
                    {
                        if (column == line.Length || line[column].Attributes != line[start].Attributes)
                        {
                            DrawRun(graphics, line, row, start, column, line[start].Attributes);
                            start = column;
                        }
                    }
                }
                if (screen.CursorVisible)
                {
                    int row = screen.CursorRow;
                    int column = screen.CursorColumn;
                    TerminalScreen.Cell[] line = screen.GetLine(row);
                    DrawRun(graphics, line, row, column, column + 1, line[column].Attributes ^ TerminalScreen.Reverse);
                }
            }
        }

        private void DrawRun(Graphics graphics, TerminalScreen.Cell[] line, int row, int start, int end, int attributes)
        {
            Color fore = ColorOf(attributes & TerminalScreen.ForeMask, _foreColorIndex);
            Color back = ColorOf((attributes & TerminalScreen.BackMask) >> 4, _backColorIndex);
            if ((attributes & TerminalScreen.Reverse) != 0)
            {
                Color swap = fore;
                fore = back;
                back = swap;
            }
            RectangleF bounds = new RectangleF(start * _cellSize.Width, row * _cellSize.Height,
                                               (end - start) * _cellSize.Width, _cellSize.Height);
            if (back != Palette[_backColorIndex])
            {
                using (Brush brush = new SolidBrush(back))
                {
                    graphics.FillRectangle(brush, bounds);
                }
            }
            char[] chars = new char[end - start];
            for (int i = start; i < end; i++)
            {
                chars[i - start] = line[i].Char;
            }
            using (Brush brush = new SolidBrush(fore))
            {
                Font font = (attributes & TerminalScreen.Bold) != 0 ? _boldFont : _terminalFont;
                graphics.DrawString(new string(chars), font, brush, bounds.Location, StringFormat.GenericTypographic);
                if ((attributes & TerminalScreen.Underline) != 0)
                {
                    using (Pen pen = new Pen(fore))
                    {
                        graphics.DrawLine(pen, bounds.Left, bounds.Bottom - 1, bounds.Right, bounds.Bottom - 1);
                    }
                }
            }
        }

        #endregion
    }
}
