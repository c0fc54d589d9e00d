using System;
using System.Text;
using System.Threading;

namespace ComponentPro.Net.Terminal
{
    /// <summary>
    /// Base of the terminal sessions: a background reader feeds what the server sends into
    /// <see cref="Screen"/>, and the server closing the connection ends the session.
    /// </summary>
    public abstract class VirtualTerminalBase : ShellBase
    {
        /// <summary>
        /// The number of scrolled-off lines a screen keeps unless told otherwise.
        /// </summary>
        public const int DefaultHistoryMaxLength = 300;

        private readonly TerminalScreen _screen;
        private readonly TerminalOptions _options = new TerminalOptions();
        private Encoding _encoding = Encoding.GetEncoding("iso-8859-1");

        protected VirtualTerminalBase(int columns, int rows)
            : this(columns, rows, DefaultHistoryMaxLength)
        {
        }

        protected VirtualTerminalBase(int columns, int rows, int historyMaxLength)
            : base(TelnetChannelBase.None)
        {
            _screen = new TerminalScreen(columns, rows, historyMaxLength);
            _screen.Respond = Send;
        }

        public int Columns
        {
            get { return _screen.Columns; }
        }

        public int Rows
        {
            get { return _screen.Rows; }
        }

        /// <summary>
        /// Gets the options the session negotiates with the server.
        /// </summary>
        public TerminalOptions TerminalBuffer
        {
            get { return _options; }
        }

        public TerminalScreen Screen
        {
            get { return _screen; }
        }

        /// <summary>
        /// The encoding of the text the session sends and receives.
        /// </summary>
        internal Encoding Encoding
        {
            get { return _encoding; }
            set { _encoding = value; }
        }

        /// <summary>
        /// Gets called on the reader's thread with each piece of text the server sends.
        /// </summary>
        internal Action<string> Received;

        internal override void ConnectProcessor(TelnetChannelBase channel)
        {
            base.ConnectProcessor(channel);
            Thread reader = new Thread(Read);
            reader.IsBackground = true;
            reader.Name = "Terminal reader";
            reader.Start(channel);
        }

        private void Read(object state)
        {
            TelnetChannelBase channel = (TelnetChannelBase)state;
            byte[] buffer = new byte[16384];
            char[] chars = new char[buffer.Length + 16];
            Encoding encoding = null;
            Decoder decoder = null;
            try
            {
                while (true)
                {
                    // Poll(0) holds the channel's lock only for a moment, and the reader waits
                    // between polls without it, so a send or a close never waits for the reader.
                    PollResult result = channel.Poll(0);
                    if (result == PollResult.Closed)
                    {
                        break;
                    }
                    if (result != PollResult.DataAvailable)
                    {
                        Thread.Sleep(10);
                        continue;
                    }
                    int count = channel.Receive(buffer, 0, buffer.Length);
                    if (count == 0)
                    {
                        break;
                    }
                    if (encoding != _encoding)
                    {
                        encoding = _encoding;
                        decoder = encoding.GetDecoder();
                    }
                    string text = new string(chars, 0, decoder.GetChars(buffer, 0, count, chars, 0));
                    _screen.Write(text);
                    Action<string> received = Received;
                    if (received != null)
                    {
                        received(text);
                    }
                }
            }
            catch (Exception)
            {
                // A channel that fails or is closed while it is read ends the session as well.
            }
            if (Channel == channel)
            {
                Close();
            }
        }

        /// <summary>
        /// Sends <paramref name="text"/> to the server in the session's encoding.
        /// </summary>
        internal void Send(string text)
        {
            TelnetChannelBase channel = Channel;
            if (channel != null)
            {
                byte[] data = _encoding.GetBytes(text);
                channel.Send(data, 0, data.Length);
            }
        }
    }
}
