/*
 * A Windows Forms control that paints a terminal session and turns keyboard and mouse input into
 * text sent to the server. It owns one session whose screen holds the cells; screen changes and
 * resize requests are posted to the control's thread, and bursts of changes are folded into one
 * repaint. Painting walks each row in runs of cells with equal attributes, and the same walk
 * builds the HTML and ANSI captures, while pictures reuse the painting code on a bitmap. Keys
 * become characters or escape sequences chosen by the key-mode properties, left drags select cells
 * for the clipboard, right clicks paste, and received text can be copied to a recording writer.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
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
        /// <summary>
        /// The control's own session type; one instance lives as long as the control and is closed
        /// in Dispose.
        /// </summary>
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
        /// <summary>
        /// _cellSize is one character cell in pixels; every mapping between pixels and cells
        /// (CellAt, GetSize, DrawCells, selection and cursor) multiplies or divides by it.
        /// </summary>
        private readonly Font _terminalFont = new Font(FontFamily.GenericMonospace, 10f);
        private readonly Font _boldFont;
        private readonly SizeF _cellSize;
        /// <summary>
        /// 0 while no repaint is posted, 1 from the first screen change until Redraw runs.
        /// </summary>
        private int _redrawPending;
        /// <summary>
        /// These index Palette directly in GetColors, ScreenHtml and DrawScreen, so they must lie
        /// from 0 to 7.
        /// </summary>
        private int _foreColorIndex = (int)TerminalDefaultColor.White;
        private int _backColorIndex = (int)TerminalDefaultColor.Black;
        private int _cursorColorIndex = (int)TerminalDefaultColor.Default;
        private TerminalCursorStyles _cursorStyles;
        private TerminalNewLineType _newLineType;
        private TerminalCursorKeys _cursorKeys;
        private TerminalKeysMode _keysMode;
        private TerminalHomeAndEndKeys _homeAndEndKeys;
        private TerminalBackspaceKey _backspaceKey;
        private Cursor _cursorMouse = Cursors.Arrow;
        private Cursor _cursorText = Cursors.IBeam;
        private TextWriter _recorder;
        /// <summary>
        /// Selection ends in cell coordinates (X column, Y row), kept in drag order; equal ends
        /// mean nothing is highlighted or copied.
        /// </summary>
        private Point _selectionStart;
        private Point _selectionEnd;
        /// <summary>
        /// True only from a left press inside the grid, with copying allowed, to the next release.
        /// </summary>
        private bool _selecting;

        protected TerminalControlBase()
        {
            // UserPaint with AllPaintingInWmPaint makes OnPaint draw everything, background
            // included, into the double buffer, which avoids flicker; Selectable lets the control
            // take the focus that keyboard input needs.
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
                     ControlStyles.UserPaint | ControlStyles.Selectable, true);
            _boldFont = new Font(_terminalFont, FontStyle.Bold);
            // A 1x1 bitmap gives a Graphics to measure with before the control has a handle.
            using (Bitmap bitmap = new Bitmap(1, 1))
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                // Ten M's divided by ten give one cell's width, measured with the same typographic
                // format DrawCells draws with so text lines up with the grid; e.g. 80 px for ten
                // gives 8 px per cell.
                SizeF size = graphics.MeasureString("MMMMMMMMMM", _terminalFont, PointF.Empty, StringFormat.GenericTypographic);
                _cellSize = new SizeF(size.Width / 10, _terminalFont.GetHeight(graphics));
            }
            // ScreenChanged and ScreenResizeRequested post their work to the control's thread
            // rather than touching the control where the event is raised.
            _session.StateChanged += SessionStateChanged;
            _session.Screen.Changed += ScreenChanged;
            _session.Screen.ResizeRequested += ScreenResizeRequested;
            // The session passes received text here; Record drops it unless a recording writer is
            // set.
            _session.Received = Record;
            AllowCopyingToClipboard = true;
            AllowPastingFromClipboard = true;
        }

        /// <summary>
        /// Occurs when <see cref="State"/> changes; raised through <see cref="SynchronizingObject"/> when it is set.
        /// </summary>
        public event EventHandler<ShellSessionStateChangedEventArgs> StateChanged;

        /// <summary>
        /// Occurs, on the control's thread, when the server asks for another number of columns or rows.
        /// </summary>
        public event EventHandler<RemoteResizeEventArgs> RemoteResize;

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

        /// <summary>
        /// Re-raises the session's event with this control as the sender.
        /// </summary>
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
                // A disposed control raises no more events.
                _session.StateChanged -= SessionStateChanged;
                // Only an explicit Dispose closes the session; a finalizer call (disposing false)
                // leaves it.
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

        [Category("Behavior")]
        [Description("What the arrow keys send until the server switches them.")]
        public TerminalCursorKeys CursorKeys
        {
            get { return _cursorKeys; }
            set
            {
                _cursorKeys = value;
                // The screen holds the live mode that KeySequence reads; the stored value lets
                // Reset put the configured mode back.
                Screen.ApplicationCursorKeys = value == TerminalCursorKeys.Application;
            }
        }

        [Category("Behavior")]
        [Description("What the function keys send.")]
        public TerminalKeysMode KeysMode
        {
            get { return _keysMode; }
            set { _keysMode = value; }
        }

        [Category("Behavior")]
        [Description("What the Home and End keys send.")]
        public TerminalHomeAndEndKeys HomeAndEndKeys
        {
            get { return _homeAndEndKeys; }
            set { _homeAndEndKeys = value; }
        }

        [Category("Behavior")]
        [Description("What the Backspace key sends.")]
        public TerminalBackspaceKey BackspaceKey
        {
            get { return _backspaceKey; }
            set { _backspaceKey = value; }
        }

        [Category("Behavior")]
        [Description("Whether text reaching the last column goes on at the start of the next line.")]
        public bool AutoWrap
        {
            get { return Screen.AutoWrap; }
            set { Screen.AutoWrap = value; }
        }

        /// <summary>
        /// Clears the screen and sets its modes back to their defaults.
        /// </summary>
        public void Reset()
        {
            Screen.Reset();
            // Reassigning the stored value writes the configured cursor-key mode to the screen
            // again after the reset.
            CursorKeys = _cursorKeys;
        }

        #endregion

        #region Appearance

        /// <summary>
        /// Gets or sets the palette index (<see cref="TerminalDefaultColor"/>) of the text's default colour.
        /// </summary>
        [Category("Appearance")]
        public int ForeColorIndex
        {
            get { return _foreColorIndex; }
            set
            {
                _foreColorIndex = value;
                // Repaints so the new default colour shows at once.
                Invalidate();
            }
        }

        [Category("Appearance")]
        public int BackColorIndex
        {
            get { return _backColorIndex; }
            set
            {
                _backColorIndex = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Gets or sets the palette index of the cursor's colour; <see cref="TerminalDefaultColor.Default"/>
        /// takes the colour of the text under it.
        /// </summary>
        [Category("Appearance")]
        public int NormalCursorColorIndex
        {
            get { return _cursorColorIndex; }
            set
            {
                // Besides the palette indices, Default is accepted here; DrawScreen then uses the
                // text colour of the cell under the cursor.
                _cursorColorIndex = value;
                Invalidate();
            }
        }

        [Category("Appearance")]
        public TerminalCursorStyles CursorStyles
        {
            get { return _cursorStyles; }
            set
            {
                _cursorStyles = value;
                Invalidate();
            }
        }

        /// <summary>
        /// Gets or sets the mouse pointer outside the character cells.
        /// </summary>
        [Category("Appearance")]
        public Cursor CursorMouse
        {
            get { return _cursorMouse; }
            set { _cursorMouse = value; }
        }

        /// <summary>
        /// Gets or sets the mouse pointer over the character cells.
        /// </summary>
        [Category("Appearance")]
        public Cursor CursorText
        {
            get { return _cursorText; }
            set { _cursorText = value; }
        }

        #endregion

        #region Clipboard

        [Category("Behavior")]
        [Description("Whether text selected with the mouse is copied to the clipboard.")]
        public bool AllowCopyingToClipboard { get; set; }

        [Category("Behavior")]
        [Description("Whether a right click or Shift+Insert sends the clipboard's text.")]
        public bool AllowPastingFromClipboard { get; set; }

        private Point CellAt(Point location)
        {
            // Truncates to whole cells: with 8 by 16 cells, pixel (20, 35) is column 2, row 2.
            return new Point((int)(location.X / _cellSize.Width), (int)(location.Y / _cellSize.Height));
        }

        private bool InGrid(Point cell)
        {
            // Uses the screen's current size, so the test follows any Resize.
            return cell.X >= 0 && cell.Y >= 0 && cell.X < Columns && cell.Y < Rows;
        }

        /// <summary>
        /// Gets the selection's ends, the one nearer the screen's start first.
        /// </summary>
        private void GetSelection(out Point start, out Point end)
        {
            // Orders the ends as text reads: dragging from (5, 3) back to (2, 1) gives start (2,
            // 1) and end (5, 3).
            bool reversed = _selectionEnd.Y < _selectionStart.Y ||
                            (_selectionEnd.Y == _selectionStart.Y && _selectionEnd.X < _selectionStart.X);
            start = reversed ? _selectionEnd : _selectionStart;
            end = reversed ? _selectionStart : _selectionEnd;
        }

        /// <summary>
        /// Tells whether a cell lies between the selection's ends, read as text runs.
        /// </summary>
        private bool IsSelected(int row, int column)
        {
            Point start, end;
            GetSelection(out start, out end);
            // Cells are taken as running text, not a rectangle: from (5, 1) to (2, 3), row 1 is
            // selected from column 5 on, all of row 2, and row 3 up to column 2.
            return (row > start.Y || (row == start.Y && column >= start.X)) &&
                   (row < end.Y || (row == end.Y && column <= end.X));
        }

        private string SelectedText()
        {
            Point start, end;
            GetSelection(out start, out end);
            StringBuilder text = new StringBuilder();
            // Held so the rows cannot change while they are read.
            lock (Screen.SyncRoot)
            {
                for (int row = start.Y; row <= end.Y; row++)
                {
                    int from = row == start.Y ? start.X : 0;
                    // end.X is inclusive, hence the +1; rows between the ends take every column.
                    int to = row == end.Y ? end.X + 1 : Columns;
                    if (row > start.Y)
                    {
                        text.Append(Environment.NewLine);
                    }
                    // Trailing blanks of each row are dropped, so a short line copies without
                    // padding.
                    text.Append(RunText(Screen.GetLine(row), from, to).TrimEnd(' '));
                }
            }
            return text.ToString();
        }

        private void Paste()
        {
            // The text is sent as typed input, without local echo.
            if (AllowPastingFromClipboard && Clipboard.ContainsText())
            {
                SendInput(Clipboard.GetText());
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Point cell = CellAt(e.Location);
            // Switches the pointer between CursorText over the cells and CursorMouse elsewhere.
            Cursor = InGrid(cell) ? _cursorText : _cursorMouse;
            if (_selecting)
            {
                // Dragged past an edge, the selection ends at the grid's edge.
                _selectionEnd = new Point(Math.Max(0, Math.Min(cell.X, Columns - 1)), Math.Max(0, Math.Min(cell.Y, Rows - 1)));
                // Repaints the highlight as it grows or shrinks during the drag.
                Invalidate();
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            // A right release pastes, whatever the selection.
            if (e.Button == MouseButtons.Right)
            {
                Paste();
            }
            else if (_selecting)
            {
                _selecting = false;
                string text = SelectedText();
                // A click without a drag leaves both ends equal, so nothing is copied; the last
                // selection stays highlighted until the next press.
                if (_selectionStart != _selectionEnd && text.Length > 0)
                {
                    Clipboard.SetText(text);
                }
            }
        }

        #endregion

        #region Size

        /// <summary>
        /// Gets the size the control needs to show <paramref name="columns"/> by <paramref name="rows"/> cells.
        /// </summary>
        public Size GetSize(int columns, int rows)
        {
            // Rounds up so partial cells still fit: 81 columns of 7.5 px need 608 px.
            return new Size((int)Math.Ceiling(columns * _cellSize.Width), (int)Math.Ceiling(rows * _cellSize.Height));
        }

        /// <summary>
        /// Gives the screen <paramref name="columns"/> and <paramref name="rows"/>, keeping its text, and
        /// tells the server the new size.
        /// </summary>
        public void SetSize(int columns, int rows)
        {
            // The screen is resized first; the server is told only while a channel is attached.
            Screen.Resize(columns, rows);
            // Read once, so the null check and the call see the same channel.
            TelnetChannelBase channel = _session.Channel;
            if (channel != null)
            {
                channel.SetTerminalSize(columns, rows);
            }
        }

        private void ScreenResizeRequested(object sender, RemoteResizeEventArgs e)
        {
            // Control.BeginInvoke throws without a window handle, so a request that comes before
            // the handle exists is dropped.
            if (IsHandleCreated)
            {
                BeginInvoke(new MethodInvoker(delegate
                {
                    EventHandler<RemoteResizeEventArgs> handler = RemoteResize;
                    if (handler != null)
                    {
                        handler(this, e);
                    }
                }));
            }
        }

        #endregion

        #region Capture and recording

        /// <summary>
        /// Saves the visible screen as a picture, as HTML or as text with ANSI sequences;
        /// <see cref="TerminalCaptureFileFormat.Unknown"/> takes the format from the file name's extension.
        /// </summary>
        public void Save(string fileName, TerminalCaptureFileFormat format)
        {
            if (format == TerminalCaptureFileFormat.Unknown)
            {
                // e.g. "screen.htm" gives "HTM", which the switch maps to "HTML".
                string extension = Path.GetExtension(fileName).TrimStart('.').ToUpperInvariant();
                switch (extension)
                {
                    case "HTM":
                        extension = "HTML";
                        break;
                    case "JPG":
                        extension = "JPEG";
                        break;
                    case "TIF":
                        extension = "TIFF";
                        break;
                    case "ANS":
                        extension = "ANSI";
                        break;
                }
                // Enum.Parse throws ArgumentException for an extension with no matching format
                // name.
                format = (TerminalCaptureFileFormat)Enum.Parse(typeof(TerminalCaptureFileFormat), extension);
            }
            if (format == TerminalCaptureFileFormat.HTML || format == TerminalCaptureFileFormat.ANSI)
            {
                // Text formats go straight to the file; the rest are rendered as pictures.
                File.WriteAllText(fileName, format == TerminalCaptureFileFormat.HTML ? ScreenHtml() : ScreenAnsi());
                return;
            }
            ImageFormat[] imageFormats = { ImageFormat.Bmp, ImageFormat.Gif, null, ImageFormat.Jpeg, ImageFormat.Png, ImageFormat.Tiff };
            // The picture is exactly the grid's size and is drawn by the same code as the control,
            // selection and cursor included.
            Size size = GetSize(Columns, Rows);
            using (Bitmap bitmap = new Bitmap(size.Width, size.Height))
            {
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    DrawScreen(graphics);
                }
                bitmap.Save(fileName, imageFormats[(int)format - 1]);
            }
        }

        private static string HtmlColor(Color color)
        {
            // Lower-case hex: Color.FromArgb(205, 0, 0) gives "#cd0000".
            return string.Format("#{0:x2}{1:x2}{2:x2}", color.R, color.G, color.B);
        }

        private string ScreenHtml()
        {
            StringBuilder html = new StringBuilder();
            // The pre element carries the default colours; each run's span then sets its own.
            html.AppendFormat("<html><body><pre style=\"color:{0};background-color:{1}\">",
                              HtmlColor(Palette[_foreColorIndex]), HtmlColor(Palette[_backColorIndex]));
            ForEachRun(delegate(TerminalScreen.Cell[] line, int row, int start, int end, int attributes)
            {
                Color fore, back;
                GetColors(attributes, out fore, out back);
                // Reverse needs no style of its own because GetColors has already swapped the
                // colours; the run text is HTML-encoded.
                html.AppendFormat("<span style=\"color:{0};background-color:{1}{2}{3}\">{4}</span>",
                                  HtmlColor(fore), HtmlColor(back),
                                  (attributes & TerminalScreen.Bold) != 0 ? ";font-weight:bold" : "",
                                  (attributes & TerminalScreen.Underline) != 0 ? ";text-decoration:underline" : "",
                                  WebUtility.HtmlEncode(RunText(line, start, end)));
                // A run ending at the line's length is the row's last, so the line break follows
                // it.
                if (end == line.Length)
                {
                    html.Append('\n');
                }
            });
            return html.Append("</pre></body></html>").ToString();
        }

        private string ScreenAnsi()
        {
            StringBuilder ansi = new StringBuilder();
            ForEachRun(delegate(TerminalScreen.Cell[] line, int row, int start, int end, int attributes)
            {
                // Each run starts from a reset (0) so no attribute carries over from the run
                // before.
                ansi.Append("\x1b[0");
                if ((attributes & TerminalScreen.Bold) != 0)
                {
                    ansi.Append(";1");
                }
                if ((attributes & TerminalScreen.Underline) != 0)
                {
                    ansi.Append(";4");
                }
                if ((attributes & TerminalScreen.Reverse) != 0)
                {
                    ansi.Append(";7");
                }
                if ((attributes & TerminalScreen.ForeMask) != 0)
                {
                    // Colour fields hold palette index plus one, so 29 plus a fore value of 2
                    // gives 31 and 39 plus a back value of 1 gives 40; 0 leaves the default.
                    ansi.Append(';').Append(29 + (attributes & TerminalScreen.ForeMask));
                }
                if ((attributes & TerminalScreen.BackMask) != 0)
                {
                    ansi.Append(';').Append(39 + ((attributes & TerminalScreen.BackMask) >> 4));
                }
                string text = RunText(line, start, end);
                // Trailing blanks are trimmed only at the end of a plain row, so spaces with a
                // colour or attribute are kept.
                ansi.Append('m').Append(end == line.Length && attributes == 0 ? text.TrimEnd(' ') : text);
                if (end == line.Length)
                {
                    // Every row ends with a reset and CR LF, so the file restarts each line from
                    // plain text.
                    ansi.Append("\x1b[0m\r\n");
                }
            });
            return ansi.ToString();
        }

        /// <summary>
        /// Starts writing all that the server sends, escape sequences included, to <paramref name="writer"/>.
        /// </summary>
        public void StartRecording(TextWriter writer)
        {
            // Replaces any current writer without closing it.
            _recorder = writer;
        }

        /// <summary>
        /// Stops the recording, if any, and closes its writer when <paramref name="close"/> is true.
        /// </summary>
        public void StopRecording(bool close)
        {
            // Taking and clearing the field in one step means Record sees either the writer or
            // null; only the caller that got the writer closes it.
            TextWriter recorder = Interlocked.Exchange(ref _recorder, null);
            if (recorder != null && close)
            {
                // The lock keeps Close from running in the middle of a Write and Flush in Record.
                lock (recorder)
                {
                    recorder.Close();
                }
            }
        }

        private void Record(string text)
        {
            // Read once, so a StopRecording on another thread between the test and the write does
            // not leave a null here.
            TextWriter recorder = _recorder;
            if (recorder != null)
            {
                lock (recorder)
                {
                    recorder.Write(text);
                    // Each chunk is flushed at once, so the file keeps up with the session.
                    recorder.Flush();
                }
            }
        }

        #endregion

        #region Keyboard

        protected override bool IsInputKey(Keys keyData)
        {
            // Claims every key, so arrows, Tab and the like reach OnKeyDown instead of moving
            // focus to another control.
            return true;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            // Focus comes first so key presses after a click reach this control.
            Focus();
            base.OnMouseDown(e);
            Point cell = CellAt(e.Location);
            // Sets the selecting flag for this press only; other buttons, copying turned off or a
            // press outside the grid leave it false.
            _selecting = e.Button == MouseButtons.Left && AllowCopyingToClipboard && InGrid(cell);
            // Both ends start at the pressed cell, which clears any earlier highlight.
            _selectionStart = _selectionEnd = cell;
            Invalidate();
        }

        /// <summary>
        /// Sends the keys that give no character.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Shift+Insert is tested before KeySequence so it pastes rather than sending the
            // Insert sequence.
            if (e.KeyCode == Keys.Insert && e.Shift)
            {
                Paste();
                e.Handled = true;
                return;
            }
            // Keys without a sequence return null and are left for OnKeyPress.
            string sequence = KeySequence(e.KeyCode, e.Control);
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
                // Enter sends CR alone in Carriage mode and CR LF otherwise.
                text = _newLineType == TerminalNewLineType.Carriage ? "\r" : "\r\n";
            }
            else if (e.KeyChar == '\b')
            {
                // Backspace sends DEL (0x7F) when BackspaceKey is Delete, else BS.
                text = _backspaceKey == TerminalBackspaceKey.Delete ? "\x7f" : "\b";
            }
            else
            {
                text = e.KeyChar.ToString();
            }
            SendInput(text);
            if (LocalEcho)
            {
                // The echo always moves to the next line's start on Enter, even when only CR is
                // sent.
                Screen.Write(e.KeyChar == '\r' ? "\r\n" : text);
            }
            e.Handled = true;
        }

        /// <summary>
        /// The numbers in the ESC [ n ~ sequences of F1 to F12.
        /// </summary>
        private static readonly int[] FunctionKeyNumbers = { 11, 12, 13, 14, 15, 17, 18, 19, 20, 21, 23, 24 };

        private string KeySequence(Keys key, bool control)
        {
            // The screen's mode picks the prefix: Up is ESC [ A normally and ESC O A in
            // application mode.
            string cursorKey = Screen.ApplicationCursorKeys ? "\x1bO" : "\x1b[";
            switch (key)
            {
                case Keys.Up:
                    return cursorKey + "A";
                case Keys.Down:
                    return cursorKey + "B";
                case Keys.Right:
                    return cursorKey + "C";
                case Keys.Left:
                    return cursorKey + "D";
                case Keys.Home:
                    // Rxvt Home is ESC [ H; otherwise ESC [ 1 ~.
                    return _homeAndEndKeys == TerminalHomeAndEndKeys.Rxvt ? "\x1b[H" : "\x1b[1~";
                case Keys.End:
                    return _homeAndEndKeys == TerminalHomeAndEndKeys.Rxvt ? "\x1bOw" : "\x1b[4~";
                case Keys.Insert:
                    return "\x1b[2~";
                case Keys.Delete:
                    return "\x1b[3~";
                case Keys.PageUp:
                    return "\x1b[5~";
                case Keys.PageDown:
                    return "\x1b[6~";
            }
            // F1 to F12 are consecutive in Keys, so the index runs from 0 to 11.
            if (key >= Keys.F1 && key <= Keys.F12)
            {
                return FunctionKey(key - Keys.F1, control);
            }
            return null;
        }

        /// <summary>
        /// Gets what function key <paramref name="index"/> (0 for F1) sends in the <see cref="KeysMode"/>.
        /// </summary>
        private string FunctionKey(int index, bool control)
        {
            // A case that breaks falls to the numbered ESC [ n ~ form at the end: F5 (index 4)
            // gives ESC [ 15 ~.
            switch (_keysMode)
            {
                case TerminalKeysMode.Normal:
                    if (control)
                    {
                        // With Control in Normal mode, F5 gives ESC [ 15 ; 5 ~.
                        return "\x1b[" + FunctionKeyNumbers[index] + ";5~";
                    }
                    break;
                case TerminalKeysMode.Linux:
                    if (index < 5)
                    {
                        // F1 to F5 give ESC [ [ A to ESC [ [ E; F6 and up take the numbered form.
                        return "\x1b[[" + (char)('A' + index);
                    }
                    break;
                case TerminalKeysMode.XtermR6:
                    if (index < 4)
                    {
                        return "\x1bO" + (char)('P' + index);
                    }
                    break;
                case TerminalKeysMode.Vt100Plus:
                    return "\x1bO" + (char)('P' + index);
                case TerminalKeysMode.Sco:
                    // Letters count on from M: F1 gives ESC [ M and F12 gives ESC [ X.
                    return "\x1b[" + (char)('M' + index);
                case TerminalKeysMode.Vt52:
                    if (index < 4)
                    {
                        return "\x1b" + (char)('P' + index);
                    }
                    break;
            }
            return "\x1b[" + FunctionKeyNumbers[index] + "~";
        }

        private void SendInput(string text)
        {
            _session.Send(text);
        }

        #endregion

        #region Drawing

        private void ScreenChanged(object sender, EventArgs e)
        {
            // Only the first change since the last Redraw posts one; a burst of 100 changes before
            // the UI thread runs costs a single repaint.
            if (IsHandleCreated && Interlocked.Exchange(ref _redrawPending, 1) == 0)
            {
                BeginInvoke(new MethodInvoker(Redraw));
            }
        }

        private void Redraw()
        {
            // Cleared before Invalidate so a change that comes after it posts another Redraw
            // instead of being lost.
            _redrawPending = 0;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Painting and Save share DrawScreen, so a saved picture matches the screen.
            DrawScreen(e.Graphics);
        }

        /// <summary>
        /// Gets the text and background colours of cells with <paramref name="attributes"/>.
        /// </summary>
        private void GetColors(int attributes, out Color fore, out Color back)
        {
            // Colour fields hold palette index plus one, 0 meaning the control's default: a fore
            // value of 2 picks Palette[1].
            int foreIndex = attributes & TerminalScreen.ForeMask;
            int backIndex = (attributes & TerminalScreen.BackMask) >> 4;
            fore = Palette[foreIndex == 0 ? _foreColorIndex : foreIndex - 1];
            back = Palette[backIndex == 0 ? _backColorIndex : backIndex - 1];
            // Reverse swaps the colours after the defaults are filled in, so it also swaps the
            // default pair.
            if ((attributes & TerminalScreen.Reverse) != 0)
            {
                Color swap = fore;
                fore = back;
                back = swap;
            }
        }

        private delegate void RunHandler(TerminalScreen.Cell[] line, int row, int start, int end, int attributes);

        /// <summary>
        /// Calls <paramref name="handler"/> for each run of visible cells that have the same attributes.
        /// </summary>
        private void ForEachRun(RunHandler handler)
        {
            TerminalScreen screen = Screen;
            // The lock keeps each row steady while its runs are found and handled.
            lock (screen.SyncRoot)
            {
                for (int row = 0; row < screen.Rows; row++)
                {
                    TerminalScreen.Cell[] line = screen.GetLine(row);
                    int start = 0;
                    // Column runs one past the last cell to close the final run: attributes A A B
                    // B B give runs 0 to 2 and 2 to 5; an empty line gives none.
                    for (int column = 1; column <= line.Length; column++)
                    {
                        if (column == line.Length || line[column].Attributes != line[start].Attributes)
                        {
                            handler(line, row, start, column, line[start].Attributes);
                            start = column;
                        }
                    }
                }
            }
        }

        private static string RunText(TerminalScreen.Cell[] line, int start, int end)
        {
            // end is exclusive, so the run holds end - start characters.
            char[] chars = new char[end - start];
            for (int i = start; i < end; i++)
            {
                chars[i - start] = line[i].Char;
            }
            return new string(chars);
        }

        /// <summary>
        /// Draws the screen, its text in runs of cells that look the same, the selection and the cursor.
        /// </summary>
        private void DrawScreen(Graphics graphics)
        {
            // Clearing with the default background lets DrawCells skip filling runs in that
            // colour.
            graphics.Clear(Palette[_backColorIndex]);
            ForEachRun(delegate(TerminalScreen.Cell[] line, int row, int start, int end, int attributes)
            {
                Color fore, back;
                GetColors(attributes, out fore, out back);
                DrawCells(graphics, line, row, start, end, attributes, fore, back);
            });

            TerminalScreen screen = Screen;
            lock (screen.SyncRoot)
            {
                // Equal ends mean no selection, so no highlight is drawn.
                if (_selectionStart != _selectionEnd)
                {
                    // A translucent fill (alpha 96) is laid over the text, which stays readable
                    // beneath it.
                    using (Brush brush = new SolidBrush(Color.FromArgb(96, Color.SkyBlue)))
                    {
                        for (int row = 0; row < screen.Rows; row++)
                        {
                            for (int column = 0; column < screen.Columns; column++)
                            {
                                if (IsSelected(row, column))
                                {
                                    graphics.FillRectangle(brush, column * _cellSize.Width, row * _cellSize.Height, _cellSize.Width, _cellSize.Height);
                                }
                            }
                        }
                    }
                }
                if (screen.CursorVisible)
                {
                    int row = screen.CursorRow;
                    int column = screen.CursorColumn;
                    TerminalScreen.Cell[] line = screen.GetLine(row);
                    Color fore, back;
                    GetColors(line[column].Attributes, out fore, out back);
                    // Default takes the text colour of the cell under the cursor.
                    Color cursor = _cursorColorIndex == (int)TerminalDefaultColor.Default ? fore : Palette[_cursorColorIndex];
                    if (_cursorStyles == TerminalCursorStyles.Underline)
                    {
                        using (Brush brush = new SolidBrush(cursor))
                        {
                            // The underline cursor is a 2-pixel bar along the bottom of the cell.
                            graphics.FillRectangle(brush, column * _cellSize.Width, (row + 1) * _cellSize.Height - 2, _cellSize.Width, 2);
                        }
                    }
                    else
                    {
                        // The block cursor redraws the cell with the colours swapped: the cell's
                        // background becomes the text colour and the cursor colour fills it.
                        DrawCells(graphics, line, row, column, column + 1, line[column].Attributes, back, cursor);
                    }
                }
            }
        }

        private void DrawCells(Graphics graphics, TerminalScreen.Cell[] line, int row, int start, int end, int attributes, Color fore, Color back)
        {
            // e.g. with 8 by 16 cells, columns 3 to 7 of row 2 span x 24, y 32, width 32, height
            // 16.
            RectangleF bounds = new RectangleF(start * _cellSize.Width, row * _cellSize.Height,
                                               (end - start) * _cellSize.Width, _cellSize.Height);
            // Runs on the default background skip the fill because DrawScreen has already cleared
            // to it.
            if (back != Palette[_backColorIndex])
            {
                using (Brush brush = new SolidBrush(back))
                {
                    graphics.FillRectangle(brush, bounds);
                }
            }
            using (Brush brush = new SolidBrush(fore))
            {
                Font font = (attributes & TerminalScreen.Bold) != 0 ? _boldFont : _terminalFont;
                // Drawn with the same typographic format used to measure the cell width, so
                // characters stay on the grid.
                graphics.DrawString(RunText(line, start, end), font, brush, bounds.Location, StringFormat.GenericTypographic);
                if ((attributes & TerminalScreen.Underline) != 0)
                {
                    using (Pen pen = new Pen(fore))
                    {
                        // The underline sits one pixel above the cell's bottom edge, inside the
                        // run's bounds.
                        graphics.DrawLine(pen, bounds.Left, bounds.Bottom - 1, bounds.Right, bounds.Bottom - 1);
                    }
                }
            }
        }

        #endregion
    }
}
