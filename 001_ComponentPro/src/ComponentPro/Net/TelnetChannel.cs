/*
 * Implements a Telnet client channel over a proxy-created socket: it connects, negotiates Telnet
 * options, and filters the incoming byte stream so callers see only terminal data. Incoming bytes
 * land in one 16 KB buffer. Poll refills it, and Receive copies plain runs out of it, while
 * ProcessCommand, a resumable state machine, consumes IAC sequences and answers the server's WILL,
 * DO and subnegotiation requests. Option state is kept per option code and per direction, so when
 * the server agrees to a request the client sent itself, the agreement is acknowledged without a
 * reply. The input buffer doubles as the lock object around socket reads, writes, state checks and
 * Close.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ComponentPro.Net;
using ComponentPro.Net.Terminal;

namespace ComponentPro.Net
{
    ///<summary>
    ///Terminal channel that carries a session over the Telnet protocol.
    ///</summary>
    internal class TelnetChannel : TelnetChannelBase
    {
        /// <summary>
        /// Fallbacks used when the constructor gets a negative size or no usable terminal name. The
        /// two speeds are always what the terminal-speed subnegotiation reports.
        /// </summary>
        public const string DefaultTerminalName = "DEC-VT100";
        public const int DefaultTerminalWidth = 80;
        public const int DefaultTerminalHeight = 25;
        public const int DefaultTransmitSpeed = 38400;
        public const int DefaultReceiveSpeed = 38400;

        /// <summary>
        /// ASCII DEL, which is handed to the reader in place of a received Erase Character command.
        /// </summary>
        private const byte CHAR_DELETE = 127;

        /// <summary>
        /// Telnet option codes. Only binary, echo, suppress-go-ahead, terminal type, window size
        /// and terminal speed are negotiated below; every other code is refused when offered, and
        /// these constants otherwise only supply readable names for TelnetOption.Name.
        /// </summary>
        private const byte OPTION_BINARY_TRANSMISSION = 0;
        private const byte OPTION_ECHO = 1;
        private const byte OPTION_SUPPRESS_GO_AHEAD = 3;
        private const byte OPTION_STATUS = 5;
        private const byte OPTION_TERMINAL_TYPE = 24;
        private const byte OPTION_END_OF_RECORD = 25;
        private const byte OPTION_WINDOW_SIZE = 31;
        private const byte OPTION_TERMINAL_SPEED = 32;
        private const byte OPTION_REMOTE_FLOW_CONTROL = 33;
        private const byte OPTION_X_DISPLAY_LOCATION = 35;
        private const byte OPTION_ENVIRONMENT = 36;
        private const byte OPTION_AUTHENTICATION = 37;
        private const byte OPTION_NEW_ENVIRONMENT = 39;

        /// <summary>
        /// Telnet command bytes 240–255. IAC (255) introduces every command, and inside data a
        /// doubled IAC stands for one literal 255 byte.
        /// </summary>
        private const byte COMMAND_SE = 240;
        private const byte COMMAND_NOP = 241;
        private const byte COMMAND_DATA_MARK = 242;
        private const byte COMMAND_BREAK = 243;
        private const byte COMMAND_IP = 244;
        private const byte COMMAND_ABORT_OUTPUT = 245;
        private const byte COMMAND_ARE_YOU_THERE = 246;
        private const byte COMMAND_ERASE_CHARACTER = 247;
        private const byte COMMAND_ERASE_LINE = 248;
        private const byte COMMAND_GO_AHEAD = 249;
        private const byte COMMAND_SB = 250;
        private const byte COMMAND_WILL = 251;
        private const byte COMMAND_WONT = 252;
        private const byte COMMAND_DO = 253;
        private const byte COMMAND_DONT = 254;
        private const byte COMMAND_IAC = 255;

        /// <summary>
        /// Second byte of a subnegotiation. SEND asks the peer for a value and IS carries that
        /// value back.
        /// </summary>
        private const byte SUBNEGOTIATION_IS = 0;
        private const byte SUBNEGOTIATION_SEND = 1;

        /// <summary>
        /// Shared counter, so each channel gets a distinct increasing ID starting at 1, even when
        /// channels are created on several threads.
        /// </summary>
        private static int s_nextTelnetChannelID;
        private readonly int _telnetChannelID;
        private readonly TerminalEmulation _emulation;
        private readonly TerminalOptions _options;
        private ProxySocket _socket;
        private int _width;
        private int _height;
        private readonly bool _localEcho;
        private readonly string _terminalName;

        /// <summary>
        /// The unread bytes of _inputBuffer are the range from _readIndex up to _dataLength. When
        /// the two are equal the buffer is drained and the next Poll reads from the socket.
        /// </summary>
        private int _readIndex;
        private int _dataLength;
        /// <summary>
        /// Parser state kept between calls, so a command split across two socket reads is resumed
        /// where it stopped.
        /// </summary>
        private ProtocolState state;
        /// <summary>
        /// Holds IAC as a "nothing recorded" marker until the first IS or SEND byte of the current
        /// subnegotiation is seen.
        /// </summary>
        private byte subnegotiationCommand = COMMAND_IAC;
        private TelnetOption subnegotiationOption;

        /// <summary>
        /// Receive buffer, also used as the lock object that serializes socket access with Close.
        /// </summary>
        private readonly byte[] _inputBuffer = new byte[16384];

        /// <summary>
        /// Maps a boxed option code to its TelnetOption, which GetOption creates on first use.
        /// </summary>
        private readonly Hashtable optionMap = new Hashtable();

        #region Constructors

        /// <summary>
        /// Uses VT100 emulation, no options and the default 80x25 size; the -1 values select the
        /// defaults.
        /// </summary>
        internal TelnetChannel(ProxyBase proxy, string host, int port, int timeout)
            : this(proxy, host, port, timeout, TerminalEmulation.Vt100, null, -1, -1) { }

        /// <summary>
        /// Connects immediately, so the constructor blocks until the socket is connected or throws.
        /// A width or height below zero picks the default, and null options mean remote echo and
        /// the default terminal name.
        /// </summary>
        internal TelnetChannel(
            ProxyBase proxy, string host, int port, int timeout,
            TerminalEmulation emulation, TerminalOptions options, int width, int height)
        {
            Trace(
                TraceEventType.Information, "Connecting to {0}:{1} using {2} {3}.", 
                host, port, "Telnet", GetType().Assembly.GetName().Version);

            // Interlocked keeps IDs unique when several channels are constructed at the same time.
            _telnetChannelID = Interlocked.Increment(ref s_nextTelnetChannelID);

            this._emulation = emulation;

            _width = width < 0 ? DefaultTerminalWidth : width;
            _height = height < 0 ? DefaultTerminalHeight : height;

            _options = options;

            if (options != null)
            {
                _terminalName = options.TerminalName;
                _localEcho = options.LocalEcho;
            }

            // A name of only whitespace is treated like no name, because it would be sent as-is in
            // the terminal-type reply.
            if (_terminalName == null || _terminalName.Trim().Length == 0)
            {
                _terminalName = DefaultTerminalName;
            }

            // Establish connection.
            if (proxy == null)
            {
                // use Web Proxy Component
                proxy = new WebProxyEx();
            }
            // The timeout is set before Connect so that it also applies to the connection attempt.
            this._socket = proxy.CreateSocket();
            this._socket.Timeout = timeout;

            try
            {
                _socket.Connect(host, port);

                DirectSocket directSocket = this._socket as DirectSocket;
                if (directSocket != null)
                {
                    // OutOfBandInline makes urgent TCP data, such as the byte a server sends with
                    // a Telnet Data Mark, arrive in the normal stream rather than being held
                    // apart. It only applies when the proxy returned a direct socket.
                    directSocket.Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline, 1);
                }

            }
            catch (SocketException ex)
            {
                // The socket is closed before the error leaves the constructor, because the caller
                // never receives an object it could close. Socket errors are rethrown as
                // TelnetException; any other error is traced and rethrown unchanged.
                _socket.Close();
                throw ConvertException(ex);
            }
            catch (Exception ex)
            {
                _socket.Close();
                ConvertException(ex);
                throw;
            }

            // Without local echo, the client asks the server to echo (IAC DO ECHO) and marks the
            // remote echo side as Requested, so the server's WILL ECHO reply is taken as an
            // acknowledgement.
            if (!_localEcho)
            {
                OptionSide echoSide = GetOption(OPTION_ECHO).Remote;
                RequestOption(echoSide);
            }
        }
        
        #endregion

        #region NonpublicMethods

        /// <summary>
        /// Traces the error, then wraps it in a TelnetException whose message comes from
        /// ProxySocketException. Callers throw the returned exception.
        /// </summary>
        private System.Exception ConvertException(SocketException exception)
        {
            ConvertException(exception as System.Exception);

            return new TelnetException(
                ProxySocketException.GetSocketExceptionMessage(exception), exception);
        }

        /// <summary>
        /// Only traces; callers rethrow the original exception themselves.
        /// </summary>
        private void ConvertException(System.Exception exception)
        {
            Trace(TraceEventType.Error, exception.ToString());
        }

        internal void Trace(TraceEventType traceEventType, String message, byte[] buffer, int offset, int count)
        {
        }

        internal void Trace(TraceEventType traceEventType, String format, params Object[] args)
        {
        }

        /// <summary>
        /// Looks ahead, without consuming anything, to decide whether the next bytes at index will
        /// give the reader data. In the WillReadIAC state (plain data) any non-IAC byte is data.
        /// After an IAC, only IAC IAC (a literal 255) and IAC EC (a DEL) give data; every other
        /// command, a split sequence, or an unfinished WILL/DO/SB state gives false, so Poll can
        /// consume it silently.
        /// </summary>
        private bool HasPendingData(byte[] buffer, int index, int bufferLength)
        {
            if (state == ProtocolState.WillReadIAC && buffer[index] != COMMAND_IAC)
            {
                // for performance
                return true;
            }

            // Replays the state on a local copy, so an IAC at the current byte moves on to check
            // the next byte as a command. Example: bytes FF FF give WillReadIAC then
            // WillReadCommand with 255, so true; bytes FF FB give false.
            for (ProtocolState curState = state; index < bufferLength; index++)
            {
                switch (curState)
                {
                    case ProtocolState.WillReadIAC:
                        curState = ProtocolState.WillReadCommand;
                        break;

                    case ProtocolState.WillReadCommand:
                        {
                            switch (buffer[index])
                            {
                                case COMMAND_ERASE_CHARACTER:
                                case COMMAND_IAC:
                                    return true;
                                default:
                                    return false;
                            }
                        }

                    default:
                        return false;
                }
            }
            return false;
        }

        #endregion

        #region PublicMethods

        public override TerminalEmulation Emulation { get { return _emulation; } }

        /// <summary>
        /// Not a byte count: it is 1 if a short Poll finds readable data and 0 otherwise. Because
        /// Poll can read from the socket and handle commands, this getter can send negotiation
        /// replies.
        /// </summary>
        public override int Available
        {
            get
            {
                if (Poll(100) == PollResult.DataAvailable) return 1;
                return 0;
            }
        }

        /// <summary>
        /// Returns true as soon as any unread bytes are buffered, even if they turn out to be only
        /// Telnet commands, and otherwise asks the socket without blocking.
        /// </summary>
        public override bool DataAvailable
        {
            get
            {
                if (_readIndex < _dataLength)
                {
                    return true;
                }

                lock (_inputBuffer)
                {
                    if (_socket == null)
                    {
                        return false;
                    }

                    return _socket.DataAvailable;
                }
            }
        }

        private byte[] _commandBuffer;

        /// <summary>
        /// Scratch buffer for every outgoing command. It is allocated on first use with byte 0
        /// fixed to IAC, so writers fill it from index 1; its 64-byte size caps the length of a
        /// subnegotiation reply.
        /// </summary>
        private byte[] CommandBuffer
        {
            get
            {
                if(_commandBuffer == null)
                {
                    _commandBuffer = new byte[64];
                    _commandBuffer[0] = COMMAND_IAC;
                }

                return _commandBuffer;
            }
        }

        public override int TerminalWidth
        {
            get { return _width; }
        }
        public override int TerminalHeight
        {
            get { return _height; }
        }

        /// <summary>
        /// A channel whose socket was set to null by Close, or was closed underneath, reports
        /// Closed.
        /// </summary>
        public override ChannelState GetState()
        {
            lock (_inputBuffer)
            {
                if (_socket == null || _socket.GetState() == SocketState.Closed)
                {
                    return ChannelState.Closed;
                }

                return ChannelState.Open;
            }
        }

        /// <summary>
        /// Returns DataAvailable only when the next buffered bytes will give the caller data. When
        /// the buffer is drained it first waits on the socket for up to the timeout and reads once,
        /// and a zero-byte read means the peer closed. Commands in front of the data are processed
        /// here, which can send replies. If the whole read turns out to be commands, the result is
        /// TimedOut even though bytes arrived.
        /// </summary>
        public override PollResult Poll(int timeout)
        {
            if (_readIndex == _dataLength)
            {
                try
                {
                    lock (_inputBuffer)
                    {
                        if (_socket == null)
                        {
                            return PollResult.Closed;
                        }

                        // The wait happens under the lock so that Close cannot null the socket
                        // between the null check and the wait.
                        if (!_socket.Poll(timeout, PollMode.Read))
                        {
                            return PollResult.TimedOut;
                        }
                    }

                    _readIndex = 0;
                    _dataLength = ReceiveFromSocket(_inputBuffer, 0, _inputBuffer.Length);

                    if (_dataLength == 0)
                    {
                        return PollResult.Closed;
                    }
                }
                catch (SocketException ex)
                {
                    throw ConvertException(ex);
                }
                catch (Exception ex)
                {
                    ConvertException(ex);
                    throw;
                }
            }

            // ProcessCommand gets null output and a shared dummy counter for both ref arguments.
            // That is workable because HasPendingData has already stopped the loop before the only
            // commands that write output (IAC IAC and IAC EC).
            int i = 0;

            while (_readIndex < _dataLength)
            {
                if (HasPendingData(_inputBuffer, _readIndex, _dataLength))
                {
                    return PollResult.DataAvailable;
                }

                ProcessCommand(_inputBuffer, ref _readIndex, _dataLength, null, ref i, ref i);
            }

            return PollResult.TimedOut;
        }

        /// <summary>
        /// Sends the caller's bytes exactly as given. Bytes equal to 255 are not doubled, so
        /// callers must escape IAC themselves if they send binary data.
        /// </summary>
        public override int Send(byte[] buffer, int offset, int count)
        {
            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }

            if (count < 0)
            {
                throw new ArgumentOutOfRangeException("count");
            }

            if (offset < 0)
            {
                throw new ArgumentOutOfRangeException("offset");
            }

            if (offset + count > buffer.Length)
            {
                throw new ArgumentException("The sum of offset and count is larger than the buffer length.");
            }

            if (count == 0)
            {
                return 0;
            }

            return SendToSocket(buffer, offset, count, SocketFlags.None);
        }

        /// <summary>
        /// Copies the socket reference first, so a concurrent Close cannot null it between the
        /// check and its use. Returns the count the socket reports, which may be less than
        /// requested.
        /// </summary>
        private int SendToSocket(byte[] buffer, int offset, int count, SocketFlags flags)
        {
            ProxySocket socket = _socket;

            if (socket == null)
            {
                throw new ObjectDisposedException("Telnet channel has been already closed.");
            }

            try
            {
                int sent;
                // Lock the stream to prevent simultaneous read and write operations.
                lock (_inputBuffer)
                {
                    sent = socket.Send(buffer, offset, count, flags);
                }
                Trace(TraceEventType.Verbose, "Sent {0} byte(s) of data.", sent);
                Trace(TraceEventType.Transfer, "Sent data: ", buffer, offset, sent);
                return sent;
            }
            catch (SocketException ex)
            {
                throw ConvertException(ex);
            }
            catch (Exception ex)
            {
                ConvertException(ex);
                throw;
            }
        }

        /// <summary>
        /// Blocks until at least one data byte or end of stream is available, then fills buffer
        /// with data while removing Telnet commands. Returns 0 only when the peer has closed, and
        /// otherwise returns as soon as the buffered input is drained and no more arrives within a
        /// short poll. Commands are handled inline, so replies to the server can be sent during the
        /// call.
        /// </summary>
        public override int Receive(byte[] buffer, int offset, int count)
        {
            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }

            if (count < 0)
            {
                throw new ArgumentOutOfRangeException("count");
            }

            if (offset < 0)
            {
                throw new ArgumentOutOfRangeException("offset");
            }

            if (offset + count > buffer.Length)
            {
                throw new ArgumentException("The sum of offset and count is larger than the buffer length.");
            }

            if (count == 0)
            {
                return 0;
            }

            // TimedOut results are ignored, so this loop waits until data arrives or the channel
            // closes, however many poll periods pass.
            if (_readIndex == _dataLength)
            {
                bool waiting = true;
                while(waiting)
                {
                    switch (Poll(60000000))
                    {
                        case PollResult.DataAvailable:
                            waiting = false;
                            break;
                        case PollResult.Closed:
                            return 0;
                    }
                }
            }
           
            int iacIndex;
            int chunk;
            int received = 0;
            while (received < count)
            {
                // Finishes a command left half-parsed by an earlier call before looking for plain
                // data. The loop condition guarantees room for the one byte it may write.
                if (state != ProtocolState.WillReadIAC)
                {
                    ProcessCommand(_inputBuffer, ref _readIndex, _dataLength, buffer, ref offset, ref received);
                }

                // Finds the next IAC so that only the plain run before it is copied. Example:
                // buffered "ab" IAC WILL ECHO "cd" with count 10 copies 2 bytes, processes IAC
                // WILL ECHO, then on the next pass finds no IAC and copies "cd", so received
                // becomes 4.
                iacIndex = Array.IndexOf<byte>(_inputBuffer, COMMAND_IAC, _readIndex, _dataLength - _readIndex);
                if (iacIndex > _readIndex)
                {
                    chunk = Math.Min(iacIndex - _readIndex, count - received);
                }
                else if (iacIndex == _readIndex)
                {
                    // An IAC at the read position means a command starts here, so nothing is
                    // copied and ProcessCommand below consumes it.
                    chunk = 0;
                }
                else
                {
                    chunk = Math.Min(_dataLength - _readIndex, count - received);
                }
                if (chunk > 0)
                {
                    Array.Copy(_inputBuffer, _readIndex, buffer, offset, chunk);
                    _readIndex += chunk;
                    offset += chunk;
                    received += chunk;
                }
                // Only called while room is left, because IAC IAC or IAC EC writes one byte to the
                // output without a bounds check.
                if (received < count)
                {
                    ProcessCommand(_inputBuffer, ref _readIndex, _dataLength, buffer, ref offset, ref received);
                }
                // A drained buffer is refilled through a short Poll. Returning here keeps the call
                // from blocking once some data has been delivered.
                if (_readIndex == _dataLength && Poll(100) != PollResult.DataAvailable)
                {
                    return received;
                }
            }
            return received;
        }


        /// <summary>
        /// Returns 0 when the peer has closed the connection; Poll treats that as Closed.
        /// </summary>
        private int ReceiveFromSocket(byte[] buffer, int offset, int count)
        {
            ProxySocket socket = _socket;

            if (socket == null)
            {
                throw new ObjectDisposedException("Telnet channel has been already closed.");
            }

            try
            {
                int received;
                // Lock the stream to prevent simultaneous read and write operations.
                lock (_inputBuffer)
                {
                    received = socket.Receive(buffer, offset, count, SocketFlags.None);
                }
                Trace(TraceEventType.Verbose, "Received {0} byte(s) of data.", received);
                Trace(TraceEventType.Transfer, "Received data: ", buffer, offset, received);
                return received;
            }
            catch (SocketException ex)
            {
                throw ConvertException(ex);
            }
            catch (Exception ex)
            {
                ConvertException(ex);
                throw;
            }
        }

        /// <summary>
        /// Stores the new size first so any reply sends it. If window-size reporting is already
        /// agreed, the size is sent now; otherwise IAC WILL NAWS is sent, and the server's DO
        /// triggers both the acceptance and the size report in ProcessCommand. If the request is
        /// already pending or was refused, nothing is sent.
        /// </summary>
        public override void SetTerminalSize(int width, int height)
        {
            _width = width;
            _height = height;

            Trace(TraceEventType.Verbose, "Set terminal size to {0}x{1}.", width, height);

            OptionSide windowSize = GetOption(OPTION_WINDOW_SIZE).Local;
            if (windowSize.Status == OptionStatus.Enabled)
            {
                SendSubnegotiation(windowSize);
            }
            else
            {
                RequestOption(windowSize);
            }
        }

        /// <summary>
        /// Chooses the bytes from the configured break sequence: IAC IP, IAC BRK, or a single
        /// control character (Ctrl-C, Ctrl-X or Ctrl-Z). IAC BRK is used when there are no options
        /// or the value is unrecognized.
        /// </summary>
        public override void SendBreak(int duration)
        {
            Trace(TraceEventType.Verbose, "Send BREAK.");

            if (_options == null)
            {
                SendToSocket(IacBreakSequence, 0, IacBreakSequence.Length, SocketFlags.None);
                return;
            }

            switch (_options.BreakSequence)
            {
                case BreakSequence.IAC_INTERRUPT_PROCESS:
                    SendToSocket(InterruptProcessSequence, 0, InterruptProcessSequence.Length, SocketFlags.None);
                    break;
                case BreakSequence.IAC_BREAK:
                    SendToSocket(IacBreakSequence, 0, IacBreakSequence.Length, SocketFlags.None);
                    break;
                case BreakSequence.BREAK:
                    SendToSocket(CtrlCSequence, 0, CtrlCSequence.Length, SocketFlags.None);
                    break;
                case BreakSequence.CANCEL:
                    SendToSocket(CtrlXSequence, 0, CtrlXSequence.Length, SocketFlags.None);
                    break;
                case BreakSequence.SUSPEND:
                    SendToSocket(CtrlZSequence, 0, CtrlZSequence.Length, SocketFlags.None);
                    break;
                default:
                    SendToSocket(IacBreakSequence, 0, IacBreakSequence.Length, SocketFlags.None);
                    break;
            }
        }

        /// <summary>
        /// Closing twice is harmless. Afterwards sends throw ObjectDisposedException and Poll
        /// reports Closed.
        /// </summary>
        public override void Close()
        {
            lock (_inputBuffer)
            {
                if (_socket != null)
                {
                    _socket.Close();
                    _socket = null;
                }
            }
        }

        #endregion

        #region NonPublicMethods

        /// <summary>
        /// Consumes bytes starting at index, which callers place on an IAC (or mid-command when
        /// state says so), and returns as soon as one command is complete so callers can copy the
        /// data that follows. IAC IAC writes 255 and IAC EC writes DEL into output and increments
        /// count, so output must have room for one byte. Negotiation commands send replies on the
        /// socket. A subnegotiation is read through to IAC SE within one call, and running out of
        /// bytes leaves state set for the next call.
        /// </summary>
        public void ProcessCommand(byte[] buffer, ref int index, int bufferLength, byte[] output, ref int offset, ref int count)
        {
            while (index < bufferLength)
            {
                byte nextChar = buffer[index++];

                switch (state)
                {
                    // Nothing checks this byte. Callers only reach this state with the read
                    // position on an IAC.
                    case ProtocolState.WillReadIAC:
                        state = ProtocolState.WillReadCommand;
                        break;

                    case ProtocolState.WillReadCommand:
                        {
                            switch (nextChar)
                            {
                                case COMMAND_IAC:
                                    output[offset++] = nextChar;
                                    count++;
                                    state = ProtocolState.WillReadIAC;
                                    return;

                                case COMMAND_ERASE_CHARACTER:
                                    output[offset++] = CHAR_DELETE;
                                    count++;
                                    state = ProtocolState.WillReadIAC;
                                    return;

                                case COMMAND_SB:
                                    state = ProtocolState.WillReadSubnegotiationCommand;
                                    break;

                                case COMMAND_WILL:
                                    state = ProtocolState.WillReadWillCommand;
                                    break;
                                case COMMAND_DO:
                                    state = ProtocolState.WillReadDoCommand;
                                    break;
                                case COMMAND_WONT:
                                    state = ProtocolState.WillReadWontCommand;
                                    break;
                                case COMMAND_DONT:
                                    state = ProtocolState.WillReadDontCommand;
                                    break;

                                // Other commands such as NOP, GA, Data Mark or Are You There are
                                // dropped and nothing is answered.
                                default:
                                    state = ProtocolState.WillReadIAC;
                                    return;
                            }
                            break;
                        }

                    // The server offers to perform an option itself; the reply is DO or DON'T on
                    // the remote side. Binary and suppress-go-ahead are always taken, echo only
                    // when the client is not echoing locally, and anything else is refused.
                    case ProtocolState.WillReadWillCommand:
                        {
                            OptionSide side = GetOption(nextChar).Remote;

                            switch (nextChar)
                            {
                                case OPTION_BINARY_TRANSMISSION:
                                case OPTION_SUPPRESS_GO_AHEAD:
                                    AcceptOption(side);
                                    break;

                                case OPTION_ECHO: // from RFC 857.
                                    if (_localEcho)
                                    {
                                        RefuseOption(side);
                                    }
                                    else
                                    {
                                        AcceptOption(side);
                                    }
                                    break;

                                default:
                                    RefuseOption(side);
                                    break;

                            }
                            state = ProtocolState.WillReadIAC;
                            return;
                        }

                    // The server asks the client to perform an option; the reply is WILL or WON'T
                    // on the local side. Accepting window size also sends the current size at
                    // once, which is how a pending SetTerminalSize request completes.
                    case ProtocolState.WillReadDoCommand:
                        {
                            OptionSide side = GetOption(nextChar).Local;

                            switch (nextChar)
                            {
                                case OPTION_BINARY_TRANSMISSION:
                                case OPTION_SUPPRESS_GO_AHEAD:
                                case OPTION_TERMINAL_TYPE: // from RFC 1091.
                                case OPTION_TERMINAL_SPEED: //from RFC 1079.
                                    AcceptOption(side);
                                    break;

                                case OPTION_WINDOW_SIZE: // from RFC 1073.
                                    AcceptOption(side);
                                    SendSubnegotiation(side);
                                    break;

                                default:
                                    RefuseOption(side);
                                    break;
                            }
                            state = ProtocolState.WillReadIAC;
                            return;
                        }

                    // A refusal needs no reply. The matching side is marked Disabled, so a later
                    // RequestOption or AcceptOption can send again.
                    case ProtocolState.WillReadWontCommand:
                    case ProtocolState.WillReadDontCommand:
                        {
                            OptionSide side;
                            if (state == ProtocolState.WillReadWontCommand)
                            {
                                side = GetOption(nextChar).Remote;
                            }
                            else
                            {
                                side = GetOption(nextChar).Local;
                            }
                            side.Status = OptionStatus.Disabled;

                            Trace(TraceEventType.Verbose, "Received {0} option refuse for: {1}.",
                                side.Opposite.RefuseCommandName, side.Name);

                            state = ProtocolState.WillReadIAC;
                            return;
                        }

                    // Remembers which option the subnegotiation is about and clears any IS or SEND
                    // byte recorded by an earlier one.
                    case ProtocolState.WillReadSubnegotiationCommand:
                        subnegotiationOption = GetOption(nextChar);
                        subnegotiationCommand = COMMAND_IAC;
                        state = ProtocolState.WillReadSubnegotiationData;
                        break;

                    // Only the first IS or SEND byte is recorded; all other payload bytes are
                    // discarded, so any value the server sends is ignored.
                    case ProtocolState.WillReadSubnegotiationData:
                        {
                            switch (nextChar)
                            {
                                case SUBNEGOTIATION_IS:
                                case SUBNEGOTIATION_SEND:
                                    if (subnegotiationCommand == COMMAND_IAC)
                                    {
                                        subnegotiationCommand = nextChar;
                                    }
                                    break;

                                case COMMAND_IAC:
                                    state = ProtocolState.WillReadSubnegotiationIAC;
                                    break;
                            }
                            break;
                        }

                    // IAC SE ends the subnegotiation and IAC IAC is an escaped 255 inside the
                    // payload. Any other byte abandons the subnegotiation and returns to plain
                    // data.
                    case ProtocolState.WillReadSubnegotiationIAC:
                        switch (nextChar)
                        {
                            case COMMAND_SE:
                                state = ProtocolState.WillReadIAC;
                                break;

                            case COMMAND_IAC:
                                state = ProtocolState.WillReadSubnegotiationData;
                                break;

                            default:
                                Trace(TraceEventType.Error,
                                    "Unexpected byte ({0:X2}) received during option subnegotiation.", nextChar);
                                state = ProtocolState.WillReadIAC;
                                break;
                        }
                        break;

                    default:
                        throw new InvalidOperationException();
                }
                // WillReadIAC is only reached at this point when a subnegotiation has ended. If
                // the server asked with SEND, the client answers with IS for that option's local
                // side; for options other than terminal type, window size and speed,
                // SendSubnegotiation sends nothing.
                if (state == ProtocolState.WillReadIAC)
                {
                    if (subnegotiationCommand == SUBNEGOTIATION_SEND)
                    {
                        SendSubnegotiation(subnegotiationOption.Local);
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Agrees to an option. From None or Disabled, the side's own accept command (WILL for
        /// local, DO for remote) is sent. From Requested, the peer is confirming the client's own
        /// request, so nothing is sent, which avoids an endless exchange of agreements. An already
        /// Enabled side is set Enabled again and nothing is sent.
        /// </summary>
        private void AcceptOption(OptionSide side)
        {
            switch (side.Status)
            {
                case OptionStatus.None:
                case OptionStatus.Disabled:
                    CommandBuffer[1] = side.AcceptCommand;
                    CommandBuffer[2] = side.Code;
                    Trace(TraceEventType.Verbose, "Accepting {0} option request for: {1}.",
                        side.Opposite.AcceptCommandName, side.Name);
                    SendToSocket(CommandBuffer, 0, 3, SocketFlags.None);
                    break;

                case OptionStatus.Requested:
                    Trace(TraceEventType.Verbose, "Received {0} option acknowledge for: {1}.",
                        side.Opposite.AcceptCommandName, side.Name);
                    break;
            }
            side.Status = OptionStatus.Enabled;
        }

        /// <summary>
        /// Always sends WON'T or DON'T, whatever the current status, and leaves the side Disabled.
        /// </summary>
        private void RefuseOption(OptionSide side)
        {
            CommandBuffer[1] = side.RefuseCommand;
            CommandBuffer[2] = side.Code;
            Trace(TraceEventType.Verbose, "Refusing {0} option request for: {1}.",
                side.Opposite.AcceptCommandName, side.Name);
            SendToSocket(CommandBuffer, 0, 3, SocketFlags.None);
            side.Status = OptionStatus.Disabled;
        }

        /// <summary>
        /// Sends WILL or DO only from None or Disabled. A side that is already Requested or Enabled
        /// is left alone, so repeated requests do not flood the server. The Requested mark is what
        /// lets AcceptOption recognize the reply.
        /// </summary>
        private void RequestOption(OptionSide side)
        {
            switch (side.Status)
            {
                case OptionStatus.None:
                case OptionStatus.Disabled:
                    break;
                default:
                    return;
            }

            CommandBuffer[1] = side.AcceptCommand;
            CommandBuffer[2] = side.Code;
            Trace(TraceEventType.Verbose, "Requesting {0} option for: {1}.",
                side.AcceptCommandName, side.Name);
            SendToSocket(CommandBuffer, 0, 3, SocketFlags.None);
            side.Status = OptionStatus.Requested;
        }

        /// <summary>
        /// Writes IAC SB code, the payload, then IAC SE into CommandBuffer, and sends it in one
        /// call. Terminal type and speed add the IS byte before their ASCII text, while window size
        /// carries four raw bytes. Other option codes send nothing, and args is not read.
        /// </summary>
        private void SendSubnegotiation(OptionSide side, params object[] args)
        {
            int length;
            string description;

            switch (side.Code)
            {
                case OPTION_TERMINAL_TYPE:
                    CommandBuffer[1] = COMMAND_SB;
                    CommandBuffer[2] = side.Code;
                    CommandBuffer[3] = SUBNEGOTIATION_IS;
                    length = 4;
                    description = WriteTerminalType(CommandBuffer, ref length, false);
                    CommandBuffer[length++] = COMMAND_IAC;
                    CommandBuffer[length++] = COMMAND_SE;
                    Trace(TraceEventType.Verbose, "Sending Terminal Type IS Subnegotiation ({0}).", description);
                    SendToSocket(CommandBuffer, 0, length, SocketFlags.None);
                    return;

                case OPTION_WINDOW_SIZE:
                    CommandBuffer[1] = COMMAND_SB;
                    CommandBuffer[2] = side.Code;
                    length = 3;
                    // Example: 80x25 gives IAC SB 31 0 80 0 25 IAC SE, which is 9 bytes.
                    description = WriteWindowSize(CommandBuffer, ref length, false);
                    CommandBuffer[length++] = COMMAND_IAC;
                    CommandBuffer[length++] = COMMAND_SE;
                    Trace(TraceEventType.Verbose, "Sending Subnegotiation About Window Size ({0}).", description);
                    SendToSocket(CommandBuffer, 0, length, SocketFlags.None);
                    return;

                case OPTION_TERMINAL_SPEED:
                    CommandBuffer[1] = COMMAND_SB;
                    CommandBuffer[2] = side.Code;
                    CommandBuffer[3] = SUBNEGOTIATION_IS;
                    length = 4;
                    description = WriteTerminalSpeed(CommandBuffer, ref length, false);
                    CommandBuffer[length++] = COMMAND_IAC;
                    CommandBuffer[length++] = COMMAND_SE;
                    Trace(TraceEventType.Verbose, "Sending Terminal Speed IS Subnegotiation ({0}).", description);
                    SendToSocket(CommandBuffer, 0, length, SocketFlags.None);
                    return;
            }
        }

        /// <summary>
        /// Writes width then height as 16-bit big-endian values, doubling any byte equal to IAC.
        /// Example: width 511 is written as 01 FF FF. Callers here pass false, so a 240 byte is
        /// written once.
        /// </summary>
        private string WriteWindowSize(byte[] buffer, ref int index, bool escapeSe)
        {
            buffer[index] = (byte)((_width >> 8) & 0xFF);
            AdvanceEscaped(buffer, ref index, escapeSe);
            buffer[index] = (byte)(_width & 0xFF);
            AdvanceEscaped(buffer, ref index, escapeSe);
            buffer[index] = (byte)((_height >> 8) & 0xFF);
            AdvanceEscaped(buffer, ref index, escapeSe);
            buffer[index] = (byte)(_height & 0xFF);
            AdvanceEscaped(buffer, ref index, escapeSe);
            return string.Format("{0}x{1}", _width, _height);
        }

        /// <summary>
        /// Leaves index one past the byte just written, and if that byte was IAC (or SE when
        /// escapeSe is set) writes a second copy first. One logical byte can therefore take two
        /// slots.
        /// </summary>
        private static void AdvanceEscaped(byte[] buffer, ref int index, bool escapeSe)
        {
            if (buffer[index] == COMMAND_IAC)
            {
                buffer[++index] = COMMAND_IAC;
            }
            if (escapeSe && buffer[index] == COMMAND_SE)
            {
                buffer[++index] = COMMAND_SE;
            }
            index++;
        }

        /// <summary>
        /// Copies the name as ASCII with no IAC escaping.
        /// </summary>
        private string WriteTerminalType(byte[] buffer, ref int index, bool escapeSe)
        {
            byte[] name = Encoding.ASCII.GetBytes(_terminalName);
            Array.Copy(name, 0, buffer, index, name.Length);
            index += name.Length;
            return _terminalName;
        }

        /// <summary>
        /// Always reports the default speeds as ASCII "38400,38400", whatever the real line speed
        /// is.
        /// </summary>
        private static string WriteTerminalSpeed(byte[] buffer, ref int index, bool escapeSe)
        {
            string speed = string.Format("{0},{1}", DefaultTransmitSpeed, DefaultReceiveSpeed);
            byte[] data = Encoding.ASCII.GetBytes(speed);
            Array.Copy(data, 0, buffer, index, data.Length);
            index += data.Length;
            return speed;
        }

        /// <summary>
        /// The Hashtable key is the boxed byte, so each code maps to one shared TelnetOption and
        /// its two sides keep their status across negotiations.
        /// </summary>
        private TelnetOption GetOption(byte code)
        {
            TelnetOption option = (TelnetOption)optionMap[code];
            if (option == null)
            {
                option = new TelnetOption(code);
                optionMap[code] = option;
            }
            return option;
        }

        /// <summary>
        /// Byte sequences that SendBreak chooses from. 3, 24 and 26 are the ASCII codes for Ctrl-C,
        /// Ctrl-X and Ctrl-Z.
        /// </summary>
        private static readonly byte[] InterruptProcessSequence = new byte[] { COMMAND_IAC, COMMAND_IP };
        private static readonly byte[] IacBreakSequence = new byte[] { COMMAND_IAC, COMMAND_BREAK };
        private static readonly byte[] CtrlCSequence = new byte[] { 3 };
        private static readonly byte[] CtrlXSequence = new byte[] { 24 };
        private static readonly byte[] CtrlZSequence = new byte[] { 26 };

        #endregion

        #region DataStructures

        /// <summary>
        /// One direction of one option together with its negotiation status. Status starts at None,
        /// the enum default. Name and Code come from the owning TelnetOption, and Opposite gives
        /// the other direction, which is used to name the command the peer sent in trace messages.
        /// </summary>
        private abstract class OptionSide
        {
            public byte Code { get { return _option.Code; } }
            public String Name { get { return _option.Name; } }
            public abstract byte AcceptCommand { get; }
            public abstract byte RefuseCommand { get; }
            public abstract String AcceptCommandName { get; }
            public abstract String RefuseCommandName { get; }
            public OptionStatus Status { get { return _status; } set { _status = value; } }
            public abstract bool IsLocal { get; }
            public abstract OptionSide Opposite { get; }
            private OptionStatus _status;
            protected TelnetOption _option;
            public OptionSide(TelnetOption option)
            {
                _option = option;
            }
        }
        /// <summary>
        /// The client's own side of an option: it is agreed to with WILL and refused with WON'T.
        /// </summary>
        private class LocalOptionSide : OptionSide
        {
            public override byte AcceptCommand { get { return COMMAND_WILL; } }
            public override byte RefuseCommand { get { return COMMAND_WONT; } }
            public override String AcceptCommandName { get { return "WILL"; } }
            public override String RefuseCommandName { get { return "WON'T"; } }
            public override bool IsLocal { get { return true; } }
            public override OptionSide Opposite { get { return _option.Remote; } }
            public LocalOptionSide(TelnetOption option) : base(option) { }
        }
        /// <summary>
        /// The server's side of an option: the client answers it with DO or DON'T.
        /// </summary>
        private class RemoteOptionSide : OptionSide
        {
            public override byte AcceptCommand { get { return COMMAND_DO; } }
            public override byte RefuseCommand { get { return COMMAND_DONT; } }
            public override String AcceptCommandName { get { return "DO"; } }
            public override String RefuseCommandName { get { return "DON'T"; } }
            public override bool IsLocal { get { return false; } }
            public override OptionSide Opposite { get { return _option.Local; } }
            public RemoteOptionSide(TelnetOption option) : base(option) { }
        }
        /// <summary>
        /// Pairs the local and remote sides for one option code. Each side is created on first
        /// access and then reused, so its status persists.
        /// </summary>
        private class TelnetOption
        {
            public byte Code { get { return _code; } }
            public String Name
            {
                get
                {
                    switch (_code)
                    {
                        case OPTION_BINARY_TRANSMISSION:
                            return "Binary Transmission";
                        case OPTION_ECHO:
                            return "Echo";
                        case OPTION_SUPPRESS_GO_AHEAD:
                            return "Suppress Go Ahead";
                        case OPTION_STATUS:
                            return "Status";
                        case OPTION_TERMINAL_TYPE:
                            return "Terminal type";
                        case OPTION_END_OF_RECORD:
                            return "End of record";
                        case OPTION_WINDOW_SIZE:
                            return "Negotiate About Window Size";
                        case OPTION_TERMINAL_SPEED:
                            return "Terminal speed";
                        case OPTION_REMOTE_FLOW_CONTROL:
                            return "Remote flow control";
                        case OPTION_X_DISPLAY_LOCATION:
                            return "X display location";
                        case OPTION_ENVIRONMENT:
                            return "Environment";
                        case OPTION_AUTHENTICATION:
                            return "Authentication";
                        case OPTION_NEW_ENVIRONMENT:
                            return "New environment";
                        default:
                            return "Unknown";
                    }
                }
            }
            public OptionSide Local
            {
                get
                {
                    if (_local == null)
                    {
                        _local = new LocalOptionSide(this);
                    }
                    return _local;
                }
            }
            public OptionSide Remote
            {
                get
                {
                    if (_remote == null)
                    {
                        _remote = new RemoteOptionSide(this);
                    }
                    return _remote;
                }
            }
            private byte _code;
            private OptionSide _local;
            private OptionSide _remote;
            public TelnetOption(byte code)
            {
                _code = code;
            }
        }
        /// <summary>
        /// Negotiation status of one side. Requested means the client sent WILL or DO and is
        /// waiting for the answer.
        /// </summary>
        private enum OptionStatus
        {
            None = 0,
            Requested = 1,
            Enabled = 3,
            Disabled = 4,
        }
        /// <summary>
        /// Parser states for ProcessCommand and HasPendingData. WillReadIAC also means "reading
        /// plain data". The WillRead… names give what the next byte is expected to be.
        /// </summary>
        private enum ProtocolState
        {
            WillReadIAC = 0,
            WillReadCommand,
            WillReadWillCommand,
            WillReadDoCommand,
            WillReadWontCommand,
            WillReadDontCommand,
            WillReadSubnegotiationCommand,
            WillReadSubnegotiationData,
            WillReadSubnegotiationIAC,
        }
        #endregion
    }

}
