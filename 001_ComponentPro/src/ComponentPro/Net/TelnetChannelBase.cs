using ComponentPro.Net.Terminal;

namespace ComponentPro.Net
{
    /// <summary>
    /// Base of the channels that carry a terminal session between a shell and its server.
    /// </summary>
    internal abstract class TelnetChannelBase
    {
        /// <summary>
        /// The channel of a shell that has not connected yet.
        /// </summary>
        public static readonly TelnetChannelBase None = null;

        public abstract TerminalEmulation Emulation { get; }

        public abstract int Available { get; }

        public abstract bool DataAvailable { get; }

        public abstract int TerminalWidth { get; }

        public abstract int TerminalHeight { get; }

        public abstract ChannelState GetState();

        /// <summary>
        /// Waits up to <paramref name="timeout"/> microseconds for data.
        /// </summary>
        public abstract PollResult Poll(int timeout);

        public abstract int Send(byte[] buffer, int offset, int count);

        public abstract int Receive(byte[] buffer, int offset, int count);

        public abstract void SetTerminalSize(int width, int height);

        public abstract void SendBreak(int duration);

        public abstract void Close();
    }

    internal enum ChannelState
    {
        Open,
        Closed
    }

    internal enum PollResult
    {
        DataAvailable,
        TimedOut,
        Closed
    }
}
