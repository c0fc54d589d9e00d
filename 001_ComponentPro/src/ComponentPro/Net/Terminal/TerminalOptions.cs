using System;

namespace ComponentPro.Net.Terminal
{
    /// <summary>
    /// The options a terminal session negotiates with its server.
    /// </summary>
    public class TerminalOptions
    {
        /// <summary>
        /// Gets or sets the terminal type sent to the server; null or blank sends the channel's default.
        /// </summary>
        public string TerminalName { get; set; }

        /// <summary>
        /// Gets or sets whether the terminal shows what it sends itself, rather than letting the server echo it.
        /// </summary>
        public bool LocalEcho { get; set; }

        public BreakSequence BreakSequence { get; set; }
    }

    /// <summary>
    /// What the channel sends for a break.
    /// </summary>
    public enum BreakSequence
    {
        IAC_BREAK,
        IAC_INTERRUPT_PROCESS,
        BREAK,
        CANCEL,
        SUSPEND
    }

    public enum TerminalEmulation
    {
        Vt100,
        Dumb
    }

    public enum ShellSessionState
    {
        Disconnected = 0,
        Connecting,
        Connected
    }

    public class ShellSessionStateChangedEventArgs : EventArgs
    {
        private readonly ShellSessionState _oldState;
        private readonly ShellSessionState _state;

        public ShellSessionStateChangedEventArgs(ShellSessionState oldState, ShellSessionState state)
        {
            _oldState = oldState;
            _state = state;
        }

        public ShellSessionState OldState
        {
            get { return _oldState; }
        }

        public ShellSessionState State
        {
            get { return _state; }
        }
    }

    /// <summary>
    /// The size that the server asks the terminal to take.
    /// </summary>
    public class RemoteResizeEventArgs : EventArgs
    {
        private readonly int _columns;
        private readonly int _rows;

        public RemoteResizeEventArgs(int columns, int rows)
        {
            _columns = columns;
            _rows = rows;
        }

        public int Columns
        {
            get { return _columns; }
        }

        public int Rows
        {
            get { return _rows; }
        }
    }
}
