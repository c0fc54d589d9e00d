/*
 * Turns the server's output into a grid of character cells. Write feeds each character through a
 * parser kept in fields, so an escape sequence may be split across calls. The parser hands plain
 * text to Print, control characters to Control, and ESC and CSI sequences to Escape and Csi. These
 * move the cursor, change the scroll margins and attributes, or erase and shift cells; lines
 * scrolled off the top go to a bounded history. Every change happens under _syncRoot. Replies and
 * size requests go out through Respond and ResizeRequested while that lock is still held.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace ComponentPro.Net.Terminal
{
    /// <summary>
    /// The screen of a terminal session: a VT100 emulator that the server's output is fed into.
    /// </summary>
    public class TerminalScreen
    {
        /// <summary>
        /// A cell's attributes: bits 0-3 the text colour, 4-7 the background (0 the default, else the
        /// palette index plus one), then bold, underline and reverse.
        /// </summary>
        internal const int ForeMask = 0x0F;
        /// <summary>
        /// The background sits in bits 4-7 as palette index plus one, so SGR 41 (red, index 1)
        /// stores (1 + 1) &lt;&lt; 4 = 0x20.
        /// </summary>
        internal const int BackMask = 0xF0;
        internal const int Bold = 0x100;
        internal const int Underline = 0x200;
        internal const int Reverse = 0x400;

        /// <summary>
        /// A value type, so a line is one array of cells that is changed in place through
        /// _lines[row][column]; a new array's cells start with attributes 0.
        /// </summary>
        internal struct Cell
        {
            public char Char;
            public int Attributes;
        }

        private const char Esc = '\x1b';
        /// <summary>
        /// Text prints; Escape follows an ESC; Csi gathers the parameters after ESC [; Osc drops
        /// everything until BEL or ESC; Skip drops the one argument after ESC (, ESC ) or ESC #.
        /// </summary>
        private enum ParserState { Text, Escape, Csi, Osc, Skip }

        private readonly object _syncRoot = new object();
        /// <summary>
        /// Oldest line first, holding at most _historyMaxLength lines; the arrays put here are no
        /// longer slots of _lines, so later writes to the screen leave them unchanged.
        /// </summary>
        private readonly List<Cell[]> _history = new List<Cell[]>();
        private readonly int _historyMaxLength;
        /// <summary>
        /// The digits and semicolons of the CSI sequence being read; ESC [ empties it.
        /// </summary>
        private readonly StringBuilder _parameters = new StringBuilder();
        private Cell[][] _lines;
        private int _columns;
        private int _rows;
        /// <summary>
        /// Zero-based cursor position, kept inside the screen by every move.
        /// </summary>
        private int _row;
        private int _column;
        /// <summary>
        /// Inclusive zero-based scroll margins; CSI r sets them, and Resize and Reset return them
        /// to the full screen.
        /// </summary>
        private int _top;
        private int _bottom;
        private int _attributes;
        /// <summary>
        /// Set when a character lands in the last column with AutoWrap on; the next printable
        /// character first moves to column 0 of the next line, so the last column can be filled
        /// without scrolling at once.
        /// </summary>
        private bool _wrapPending;
        /// <summary>
        /// The cursor stored by ESC 7 and CSI s and brought back by ESC 8 and CSI u.
        /// </summary>
        private int _savedRow;
        private int _savedColumn;
        private int _savedAttributes;
        private ParserState _state;
        /// <summary>
        /// Shared by two states: in Csi it holds the private marker '&lt;' to '?', and in Skip it
        /// holds whichever of '(', ')' or '#' began the sequence.
        /// </summary>
        private char _prefix;
        /// <summary>
        /// Entry 0 is G0 and entry 1 is G1, each true while its line-drawing set is selected;
        /// _characterSet, switched by SO and SI, picks the one in use.
        /// </summary>
        private readonly bool[] _lineDrawing = new bool[2];
        private int _characterSet;

        /// <summary>
        /// The DEC special graphics for the characters from '_' to '~' while the line-drawing set is in use.
        /// </summary>
        private const string LineDrawingCharacters =
            "\u00a0\u25c6\u2592\u2409\u240c\u240d\u240a\u00b0\u00b1\u2424\u240b\u2518\u2510\u250c\u2514\u253c" +
            "\u23ba\u23bb\u2500\u23bc\u23bd\u251c\u2524\u2534\u252c\u2502\u2264\u2265\u03c0\u2260\u00a3\u00b7";

        /// <summary>
        /// Resize must come before Reset: Reset erases _rows lines of _lines and sets _bottom from
        /// _rows. Reset leaves AutoWrap alone, so it starts true here.
        /// </summary>
        internal TerminalScreen(int columns, int rows, int historyMaxLength)
        {
            _historyMaxLength = historyMaxLength;
            AutoWrap = true;
            Resize(columns, rows);
            Reset();
        }

        /// <summary>
        /// Occurs after the screen's content has changed.
        /// </summary>
        internal event EventHandler Changed;

        /// <summary>
        /// Occurs when the server asks for another screen size.
        /// </summary>
        internal event EventHandler<RemoteResizeEventArgs> ResizeRequested;

        /// <summary>
        /// Sends the answers to the server's status queries.
        /// </summary>
        internal Action<string> Respond;

        /// <summary>
        /// Write, Reset and Resize change the screen only while holding this object, so a reader
        /// that holds it sees the lines and cursor in one consistent state.
        /// </summary>
        internal object SyncRoot
        {
            get { return _syncRoot; }
        }

        internal int Columns
        {
            get { return _columns; }
        }

        internal int Rows
        {
            get { return _rows; }
        }

        internal int CursorRow
        {
            get { return _row; }
        }

        internal int CursorColumn
        {
            get { return _column; }
        }

        /// <summary>
        /// Private mode 25 switches it; Reset turns it back on.
        /// </summary>
        internal bool CursorVisible { get; private set; }

        /// <summary>
        /// Private mode 7; when false, the cursor stays in the last column and each further
        /// character overwrites that cell.
        /// </summary>
        internal bool AutoWrap { get; set; }

        /// <summary>
        /// Private mode 1 sets it; Reset clears it.
        /// </summary>
        internal bool ApplicationCursorKeys { get; set; }

        /// <summary>
        /// The negative rows GetLine accepts run from -1 to -HistoryLength.
        /// </summary>
        internal int HistoryLength
        {
            get { return _history.Count; }
        }

        /// <summary>
        /// Gets a visible line (0 and up) or, for negative rows, a line of the history (-1 the latest).
        /// </summary>
        internal Cell[] GetLine(int row)
        {
            // With 5 history lines, row -1 reads _history[4], the newest, and row -5 reads the
            // oldest. The live array is returned, not a copy.
            return row >= 0 ? _lines[row] : _history[_history.Count + row];
        }

        /// <summary>
        /// Writes <paramref name="text"/> to the screen exactly as if the server had sent it.
        /// </summary>
        public void Write(string text)
        {
            // The whole string is parsed under one lock, and Changed is raised once for the call
            // after the lock is released.
            lock (_syncRoot)
            {
                foreach (char c in text)
                {
                    Process(c);
                }
            }
            OnChanged();
        }

        /// <summary>
        /// Moves the cursor to the start of a new line.
        /// </summary>
        public void WriteLine()
        {
            // CR returns to column 0 and LF then moves down one row, or scrolls at the bottom
            // margin.
            Write("\r\n");
        }

        /// <summary>
        /// Gets the visible text, one line for each row.
        /// </summary>
        public override string ToString()
        {
            // Rows are joined with '\n' and carry no newline at the end; trailing blanks of each
            // row are trimmed by LineText.
            StringBuilder text = new StringBuilder();
            lock (_syncRoot)
            {
                for (int row = 0; row < _rows; row++)
                {
                    if (row > 0)
                    {
                        text.Append('\n');
                    }
                    text.Append(LineText(_lines[row]));
                }
            }
            return text.ToString();
        }

        /// <summary>
        /// Only trailing spaces are removed; leading spaces stay, so columns keep their places.
        /// </summary>
        internal static string LineText(Cell[] line)
        {
            char[] chars = new char[line.Length];
            for (int i = 0; i < line.Length; i++)
            {
                chars[i] = line[i].Char;
            }
            return new string(chars).TrimEnd(' ');
        }

        /// <summary>
        /// Clears the screen and the history and sets every mode back to its default.
        /// </summary>
        internal void Reset()
        {
            lock (_syncRoot)
            {
                // _attributes is zeroed before EraseLines because EraseCells keeps the current
                // background bits; otherwise the cleared screen would take the old background.
                _history.Clear();
                _attributes = 0;
                EraseLines(0, _rows);
                _row = _column = 0;
                _savedRow = _savedColumn = _savedAttributes = 0;
                _top = 0;
                _bottom = _rows - 1;
                _wrapPending = false;
                _state = ParserState.Text;
                // Both G0 and G1 go back to the normal set, and G0 is put back in use.
                _lineDrawing[0] = _lineDrawing[1] = false;
                _characterSet = 0;
                CursorVisible = true;
                ApplicationCursorKeys = false;
            }
            OnChanged();
        }

        /// <summary>
        /// Changes the size of the screen, keeping its text; lines that no longer fit above the cursor
        /// go to the history.
        /// </summary>
        internal void Resize(int columns, int rows)
        {
            lock (_syncRoot)
            {
                // shift is how many top lines must leave so the cursor row still fits. Example:
                // cursor on row 30 and 24 new rows gives shift 7, so old rows 0-6 go to the
                // history, old row 7 becomes row 0 and the cursor lands on row 23. On the first
                // call _lines is null, so every line starts blank.
                Cell[][] lines = new Cell[rows][];
                int shift = _lines == null ? 0 : Math.Max(0, _row - rows + 1);
                for (int i = 0; i < shift; i++)
                {
                    AddHistory(_lines[i]);
                }
                for (int row = 0; row < rows; row++)
                {
                    lines[row] = BlankLine(columns);
                    // Each new line copies up to min(new, old) columns, so narrower lines lose
                    // their right side and wider lines get blanks; rows beyond the old screen stay
                    // blank.
                    if (_lines != null && row + shift < _rows)
                    {
                        Array.Copy(_lines[row + shift], lines[row], Math.Min(columns, _columns));
                    }
                }
                _lines = lines;
                _columns = columns;
                _rows = rows;
                // The cursor keeps its text line after the shift and is clamped into the new
                // height.
                _row = Math.Max(0, Math.Min(_row - shift, rows - 1));
                _column = Math.Min(_column, columns - 1);
                // The old margins may lie outside the new height, so the region goes back to the
                // whole screen.
                _top = 0;
                _bottom = rows - 1;
                _wrapPending = false;
            }
            OnChanged();
        }

        private void OnChanged()
        {
            // The handler is copied first so an unsubscribe from another thread cannot leave a
            // null to invoke.
            EventHandler handler = Changed;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        private void Process(char c)
        {
            // Handles one character at a time; the state lives in fields, so a sequence cut off at
            // the end of one Write carries on in the next.
            switch (_state)
            {
                case ParserState.Text:
                    if (c == Esc)
                    {
                        _state = ParserState.Escape;
                    }
                    else if (c < ' ')
                    {
                        // Characters below space are controls; DEL is dropped, and everything
                        // else, including characters above 0x7F, is printed.
                        Control(c);
                    }
                    else if (c != '\x7f')
                    {
                        Print(c);
                    }
                    break;

                case ParserState.Escape:
                    _state = ParserState.Text;
                    Escape(c);
                    break;

                case ParserState.Csi:
                    // Digits and ';' build the parameter list, e.g. "5;10" for ESC [ 5 ; 10 H.
                    if ((c >= '0' && c <= '9') || c == ';')
                    {
                        _parameters.Append(c);
                    }
                    else if (c >= '<' && c <= '?')
                    {
                        // A private marker such as '?'; only the last one read is kept.
                        _prefix = c;
                    }
                    else if (c >= '@' && c <= '~')
                    {
                        // A final byte from '@' to '~' ends the sequence; the state goes back to
                        // Text before Csi runs, so a handler that changes the state (through
                        // Reset) is not overwritten.
                        _state = ParserState.Text;
                        Csi(c);
                    }
                    else if (c == Esc)
                    {
                        // An ESC inside a sequence drops what was gathered and starts a new
                        // escape.
                        _state = ParserState.Escape;
                    }
                    else if (c < ' ')
                    {
                        // Control characters inside a CSI act at once without ending it; other
                        // bytes, such as space, '/' or ':', are ignored.
                        Control(c);
                    }
                    break;

                case ParserState.Osc:
                    // An operating system command ends with BEL or with ESC \.
                    if (c == '\a')
                    {
                        // The command's text is discarded. After ESC, Escape has no case for the
                        // closing '\', so it is consumed and parsing returns to Text.
                        _state = ParserState.Text;
                    }
                    else if (c == Esc)
                    {
                        _state = ParserState.Escape;
                    }
                    break;

                case ParserState.Skip:
                    _state = ParserState.Text;
                    // For ESC # the argument is just dropped.
                    if (_prefix != '#')
                    {
                        // ESC ( selects the set G0, ESC ) the set G1; '0' is the line-drawing set.
                        _lineDrawing[_prefix == '(' ? 0 : 1] = c == '0';
                    }
                    break;
            }
        }

        private void Control(char c)
        {
            switch (c)
            {
                case '\b':
                    // Stops at column 0 and never moves back onto the line above.
                    if (_column > 0)
                    {
                        _column--;
                    }
                    _wrapPending = false;
                    break;
                case '\t':
                    // Tab stops are fixed every 8 columns: column 5 goes to 8 and column 8 to 16,
                    // never past the last column.
                    _column = Math.Min(_columns - 1, (_column / 8 + 1) * 8);
                    break;
                case '\n':
                case '\v':
                case '\f':
                    // VT and FF act like LF; the column stays where it is.
                    LineFeed();
                    break;
                case '\r':
                    _column = 0;
                    _wrapPending = false;
                    break;
                case '\x0e':
                    // SO puts G1 in use and SI puts G0 back.
                    _characterSet = 1;
                    break;
                case '\x0f':
                    _characterSet = 0;
                    break;
            }
        }

        private void Print(char c)
        {
            // A wrap left pending by the previous character happens only now, before this one is
            // stored.
            if (_wrapPending)
            {
                _column = 0;
                LineFeed();
            }
            // With line drawing on, '_' to '~' index the 32-character table: 'q' (0x71) minus '_'
            // (0x5F) gives entry 18.
            if (_lineDrawing[_characterSet] && c >= '_' && c <= '~')
            {
                c = LineDrawingCharacters[c - '_'];
            }
            _lines[_row][_column].Char = c;
            _lines[_row][_column].Attributes = _attributes;
            // In the last column the cursor stays put; the pending wrap decides what the next
            // character does.
            if (_column < _columns - 1)
            {
                _column++;
            }
            else
            {
                _wrapPending = AutoWrap;
            }
        }

        private void Escape(char c)
        {
            switch (c)
            {
                case '[':
                    _state = ParserState.Csi;
                    // A new CSI starts with no parameters and no private marker.
                    _parameters.Length = 0;
                    _prefix = '\0';
                    break;
                case ']':
                    _state = ParserState.Osc;
                    break;
                case '(':
                case ')':
                case '#':
                    // A character set or line size selection: its one argument comes next.
                    _prefix = c;
                    _state = ParserState.Skip;
                    break;
                // ESC 7 and ESC 8 do the same as CSI s and CSI u.
                case '7':
                    SaveCursor();
                    break;
                case '8':
                    RestoreCursor();
                    break;
                // ESC D is a line feed and ESC E a line feed from column 0.
                case 'D':
                    LineFeed();
                    break;
                case 'E':
                    _column = 0;
                    LineFeed();
                    break;
                case 'M':
                    // ESC M moves up one line: on the top margin it scrolls the region down
                    // instead, and on row 0 outside the region it does nothing.
                    _wrapPending = false;
                    if (_row == _top)
                    {
                        ScrollDown(_top, 1);
                    }
                    else if (_row > 0)
                    {
                        _row--;
                    }
                    break;
                case 'c':
                    // ESC c is a full reset and clears the history as well.
                    _state = ParserState.Text;
                    Reset();
                    break;
            }
        }

        private void Csi(char command)
        {
            // Empty or unparsable fields become 0, and p has at least two entries so p[1] reads 0
            // when only one was given. "5;10" gives {5, 10}; "" gives {0, 0}.
            string[] texts = _parameters.ToString().Split(';');
            int[] p = new int[Math.Max(2, texts.Length)];
            for (int i = 0; i < texts.Length; i++)
            {
                int.TryParse(texts[i], out p[i]);
            }
            // A missing or zero count means 1, so ESC [ A moves up one row.
            int n = Math.Max(1, p[0]);

            if (_prefix == '?')
            {
                // Each parameter of ESC [ ? ... h sets a mode and of ... l clears it; any other
                // command with '?' is ignored.
                if (command == 'h' || command == 'l')
                {
                    foreach (int mode in p)
                    {
                        SetPrivateMode(mode, command == 'h');
                    }
                }
                return;
            }
            // Sequences with the other markers '<', '=' or '>' are ignored entirely.
            if (_prefix != '\0')
            {
                return;
            }
            // Only the sequences that move the cursor end a pending wrap.
            if ("ABeCaDEFG`dHfLMr".IndexOf(command) >= 0)
            {
                _wrapPending = false;
            }

            switch (command)
            {
                case 'A':
                    // Stops at the top margin when the cursor is on or below it, else at row 0:
                    // with top 5 and row 7, moving up 10 ends on row 5.
                    _row = Math.Max(_row >= _top ? _top : 0, _row - n);
                    break;
                case 'B':
                case 'e':
                    // Stops at the bottom margin when the cursor is on or above it, else at the
                    // last row.
                    _row = Math.Min(_row <= _bottom ? _bottom : _rows - 1, _row + n);
                    break;
                case 'C':
                case 'a':
                    _column = Math.Min(_columns - 1, _column + n);
                    break;
                case 'D':
                    _column = Math.Max(0, _column - n);
                    break;
                case 'E':
                    // CSI E and CSI F go down or up n lines to column 0, limited by the screen
                    // rather than the margins.
                    _row = Math.Min(_rows - 1, _row + n);
                    _column = 0;
                    break;
                case 'F':
                    _row = Math.Max(0, _row - n);
                    _column = 0;
                    break;
                case 'G':
                case '`':
                    // The column is one-based: ESC [ 10 G puts the cursor in column 9.
                    _column = Math.Min(_columns - 1, n - 1);
                    break;
                case 'd':
                    _row = Math.Min(_rows - 1, n - 1);
                    break;
                case 'H':
                case 'f':
                    // Both numbers are one-based and ignore the margins: ESC [ 5 ; 10 H goes to
                    // row 4, column 9, and ESC [ H goes to 0, 0.
                    _row = Math.Min(_rows - 1, n - 1);
                    _column = Math.Min(_columns - 1, Math.Max(1, p[1]) - 1);
                    break;
                case 'J':
                    // 0 erases from the cursor to the end of the screen, 1 from the start through
                    // the cursor, and any other value the whole screen; the history is untouched.
                    if (p[0] == 0)
                    {
                        EraseCells(_row, _column, _columns);
                        EraseLines(_row + 1, _rows);
                    }
                    else if (p[0] == 1)
                    {
                        EraseLines(0, _row);
                        EraseCells(_row, 0, _column + 1);
                    }
                    else
                    {
                        EraseLines(0, _rows);
                    }
                    break;
                case 'K':
                    // The same three choices as CSI J, limited to the cursor's line.
                    if (p[0] == 0)
                    {
                        EraseCells(_row, _column, _columns);
                    }
                    else if (p[0] == 1)
                    {
                        EraseCells(_row, 0, _column + 1);
                    }
                    else
                    {
                        EraseCells(_row, 0, _columns);
                    }
                    break;
                case 'L':
                    // Inserts n blank lines at the cursor; lines pushed past the bottom margin are
                    // lost. Outside the region nothing happens.
                    if (_row >= _top && _row <= _bottom)
                    {
                        ScrollDown(_row, n);
                        _column = 0;
                    }
                    break;
                case 'M':
                    if (_row >= _top && _row <= _bottom)
                    {
                        // Deletes n lines at the cursor and pulls the rest up, with blanks at the
                        // bottom margin; when the cursor is on row 0, the deleted lines go to the
                        // history.
                        ScrollUp(_row, n);
                        _column = 0;
                    }
                    break;
                case '@':
                    // Inserts n blanks: with 80 columns, column 10 and n 3, cells 10-76 move to
                    // 13-79 and cells 10-12 are blanked.
                    ShiftCells(_column, Math.Min(_columns, _column + n));
                    break;
                case 'P':
                    // Deletes n cells: with 80 columns, column 10 and n 3, cells 13-79 move to
                    // 10-76 and cells 77-79 are blanked.
                    ShiftCells(Math.Min(_columns, _column + n), _column);
                    break;
                case 'X':
                    // Blanks n cells from the cursor without moving the rest.
                    EraseCells(_row, _column, Math.Min(_columns, _column + n));
                    break;
                case 'S':
                    // Scrolls the whole region; when the top margin is row 0, the lines that leave
                    // it go to the history.
                    ScrollUp(_top, n);
                    break;
                case 'T':
                    ScrollDown(_top, n);
                    break;
                case 'm':
                    // texts.Length is passed so the padding zero in p is not read as a code; ESC [
                    // m has one empty field, read as 0, which resets.
                    SelectGraphicRendition(p, texts.Length);
                    break;
                case 'r':
                    // One-based margins, where a bottom of 0 means the last row: ESC [ 5 ; 20 r on
                    // 24 rows gives top 4, bottom 19. A region of a single line is refused, and an
                    // accepted one homes the cursor to 0, 0.
                    int top = Math.Max(1, p[0]) - 1;
                    int bottom = p[1] == 0 ? _rows - 1 : Math.Min(_rows, p[1]) - 1;
                    if (top < bottom)
                    {
                        _top = top;
                        _bottom = bottom;
                        _row = _column = 0;
                    }
                    break;
                case 'n':
                    if (p[0] == 5)
                    {
                        // 5 asks for status and 6 for the cursor position, reported one-based: row
                        // 4, column 9 answers ESC [ 5 ; 10 R.
                        Answer("\x1b[0n");
                    }
                    else if (p[0] == 6)
                    {
                        Answer(string.Format("\x1b[{0};{1}R", _row + 1, _column + 1));
                    }
                    break;
                case 'c':
                    // Answered only with no parameter or 0.
                    if (p[0] == 0)
                    {
                        Answer("\x1b[?1;2c");
                    }
                    break;
                case 's':
                    SaveCursor();
                    break;
                case 'u':
                    RestoreCursor();
                    break;
                case 't':
                    // ESC [ 8 ; rows ; columns t: ESC [ 8 ; 40 ; 120 t asks for 120 columns and 40
                    // rows, and a 0 keeps the current value. Both fields must be present.
                    if (p[0] == 8 && texts.Length >= 3)
                    {
                        RequestResize(p[2] > 0 ? p[2] : _columns, p[1] > 0 ? p[1] : _rows);
                    }
                    break;
            }
        }

        /// <summary>
        /// Modes other than 1, 3, 7 and 25 are ignored, including the padding 0 when only one mode
        /// was sent.
        /// </summary>
        private void SetPrivateMode(int mode, bool set)
        {
            switch (mode)
            {
                case 1:
                    ApplicationCursorKeys = set;
                    break;
                case 3:
                    // Switching between 132 and 80 columns clears the screen.
                    EraseLines(0, _rows);
                    _row = _column = 0;
                    RequestResize(set ? 132 : 80, _rows);
                    break;
                case 7:
                    AutoWrap = set;
                    break;
                case 25:
                    CursorVisible = set;
                    break;
            }
        }

        private void SelectGraphicRendition(int[] p, int count)
        {
            // Codes are applied in order, so ESC [ 0 ; 1 m resets and then sets bold.
            for (int i = 0; i < count; i++)
            {
                int code = p[i];
                if (code == 0)
                {
                    _attributes = 0;
                }
                else if (code == 1)
                {
                    _attributes |= Bold;
                }
                else if (code == 4)
                {
                    _attributes |= Underline;
                }
                else if (code == 7)
                {
                    _attributes |= Reverse;
                }
                else if (code == 22)
                {
                    _attributes &= ~Bold;
                }
                else if (code == 24)
                {
                    _attributes &= ~Underline;
                }
                else if (code == 27)
                {
                    _attributes &= ~Reverse;
                }
                else if ((code >= 30 && code <= 37) || (code >= 90 && code <= 97))
                {
                    // Normal and bright codes share the eight colours: 31 and 91 both give 31 % 10
                    // + 1 = 2.
                    _attributes = (_attributes & ~ForeMask) | (code % 10 + 1);
                }
                else if (code == 39)
                {
                    _attributes &= ~ForeMask;
                }
                else if ((code >= 40 && code <= 47) || (code >= 100 && code <= 107))
                {
                    // 41 and 101 both give (1 + 1) << 4, the same background.
                    _attributes = (_attributes & ~BackMask) | ((code % 10 + 1) << 4);
                }
                else if (code == 49)
                {
                    _attributes &= ~BackMask;
                }
                else if ((code == 38 || code == 48) && i + 2 < count && p[i + 1] == 5)
                {
                    // A colour of the 256-colour palette: its first sixteen map onto the eight.
                    int color = p[i + 2] < 16 ? p[i + 2] % 8 + 1 : 0;
                    _attributes = code == 38
                        ? (_attributes & ~ForeMask) | color
                        : (_attributes & ~BackMask) | (color << 4);
                    i += 2;
                }
                else if ((code == 38 || code == 48) && i + 1 < count && p[i + 1] == 2)
                {
                    // A colour given as red, green and blue has no place in the palette: the colour stays.
                    i += 4;
                }
            }
        }

        private void Answer(string text)
        {
            // Without a Respond handler, replies are dropped; the handler runs with SyncRoot held.
            Action<string> respond = Respond;
            if (respond != null)
            {
                respond(text);
            }
        }

        private void RequestResize(int columns, int rows)
        {
            // Only raises the event; the screen keeps its size unless Resize is called.
            EventHandler<RemoteResizeEventArgs> handler = ResizeRequested;
            if (handler != null)
            {
                handler(this, new RemoteResizeEventArgs(columns, rows));
            }
        }

        /// <summary>
        /// Character sets and the pending wrap are not saved.
        /// </summary>
        private void SaveCursor()
        {
            _savedRow = _row;
            _savedColumn = _column;
            _savedAttributes = _attributes;
        }

        private void RestoreCursor()
        {
            // Clamped because Resize may have shrunk the screen since the save.
            _row = Math.Min(_savedRow, _rows - 1);
            _column = Math.Min(_savedColumn, _columns - 1);
            _attributes = _savedAttributes;
            _wrapPending = false;
        }

        private void LineFeed()
        {
            _wrapPending = false;
            // On the bottom margin the region scrolls; below it the cursor moves down until the
            // last row, where a line feed does nothing.
            if (_row == _bottom)
            {
                ScrollUp(_top, 1);
            }
            else if (_row < _rows - 1)
            {
                _row++;
            }
        }

        /// <summary>
        /// Moves the lines from <paramref name="from"/> to the bottom margin up by <paramref name="count"/>;
        /// the lines that leave the top of the screen go to the history.
        /// </summary>
        private void ScrollUp(int from, int count)
        {
            // The count is capped at the lines in the region, and one line moves per step; lines
            // go to the history only when the region starts at row 0, so with a higher top margin
            // they are lost.
            count = Math.Min(count, _bottom - from + 1);
            for (int i = 0; i < count; i++)
            {
                if (from == 0)
                {
                    AddHistory(_lines[0]);
                }
                // The row leaving at 'from' is overwritten by the shift, so the array sent to
                // history is no longer on the screen.
                Array.Copy(_lines, from + 1, _lines, from, _bottom - from);
                _lines[_bottom] = BlankLine(_columns);
            }
        }

        private void ScrollDown(int from, int count)
        {
            // Lines pushed past the bottom margin are dropped; nothing goes to the history.
            count = Math.Min(count, _bottom - from + 1);
            for (int i = 0; i < count; i++)
            {
                Array.Copy(_lines, from, _lines, from + 1, _bottom - from);
                _lines[from] = BlankLine(_columns);
            }
        }

        private void AddHistory(Cell[] line)
        {
            // A limit of zero or less keeps no history at all.
            if (_historyMaxLength <= 0)
            {
                return;
            }
            if (_history.Count == _historyMaxLength)
            {
                // When full, the oldest line is removed before the new one is added.
                _history.RemoveAt(0);
            }
            _history.Add(line);
        }

        /// <summary>
        /// Moves the cells of the cursor's line from <paramref name="source"/> on to
        /// <paramref name="target"/>, filling the gap with blanks.
        /// </summary>
        private void ShiftCells(int source, int target)
        {
            Cell[] line = _lines[_row];
            // length is how many cells survive the shift; Array.Copy copies overlapping ranges
            // within one array as if through a temporary buffer.
            int length = _columns - Math.Max(source, target);
            Array.Copy(line, source, line, target, length);
            // Moving right blanks the opened gap at source; moving left blanks the cells freed at
            // the end.
            if (source < target)
            {
                EraseCells(_row, source, target);
            }
            else
            {
                EraseCells(_row, target + length, _columns);
            }
        }

        private void EraseCells(int row, int from, int to)
        {
            // from is inclusive and to exclusive.
            for (int i = from; i < to; i++)
            {
                _lines[row][i].Char = ' ';
                // Erased cells keep the current background but lose the foreground, bold,
                // underline and reverse.
                _lines[row][i].Attributes = _attributes & BackMask;
            }
        }

        private void EraseLines(int from, int to)
        {
            for (int row = from; row < to; row++)
            {
                EraseCells(row, 0, _columns);
            }
        }

        private static Cell[] BlankLine(int columns)
        {
            // New lines get attributes 0, the default colours, whatever the current background.
            Cell[] line = new Cell[columns];
            for (int i = 0; i < columns; i++)
            {
                line[i].Char = ' ';
            }
            return line;
        }
    }
}
