using System;
using System.ComponentModel;
using ComponentPro.Net.Terminal;
using ComponentPro.Resources;

namespace ComponentPro.Net
{
    /// <summary>
    /// Base of the shell sessions: holds the session's channel, its state and its timeout.
    /// </summary>
    public abstract class ShellBase
    {
        private readonly object _channelLock = new object();
        private TelnetChannelBase _channel;
        private ShellSessionState _state;
        private int _timeout = 60000;

        /// <summary>
        /// A channel that is handed in is already connected, and so is the shell.
        /// </summary>
        internal ShellBase(TelnetChannelBase channel)
        {
            _channel = channel;
            if (channel != null)
            {
                _state = ShellSessionState.Connected;
            }
        }

        /// <summary>
        /// Occurs when <see cref="State"/> changes; raised through <see cref="SynchronizingObject"/> when it is set.
        /// </summary>
        public event EventHandler<ShellSessionStateChangedEventArgs> StateChanged;

        /// <summary>
        /// Gets the state of the session.
        /// </summary>
        public ShellSessionState State
        {
            get { return _state; }
        }

        /// <summary>
        /// Gets or sets the time, in milliseconds, that connecting, proxy handshakes and sends may take.
        /// </summary>
        public int Timeout
        {
            get { return _timeout; }
            set { _timeout = value; }
        }

        /// <summary>
        /// Gets or sets the object that marshals the events to its thread.
        /// </summary>
        public ISynchronizeInvoke SynchronizingObject { get; set; }

        internal TelnetChannelBase Channel
        {
            get { return _channel; }
        }

        internal void SetState(ShellSessionState state)
        {
            ShellSessionState oldState = _state;
            if (oldState == state)
            {
                return;
            }
            _state = state;

            EventHandler<ShellSessionStateChangedEventArgs> handler = StateChanged;
            if (handler == null)
            {
                return;
            }
            ShellSessionStateChangedEventArgs args = new ShellSessionStateChangedEventArgs(oldState, state);
            if (SynchronizingObject != null)
            {
                SynchronizingObject.BeginInvoke(handler, new object[] { this, args });
            }
            else
            {
                handler(this, args);
            }
        }

        /// <summary>
        /// Makes <paramref name="channel"/> the session's channel. While another channel is open, the
        /// new one is closed and the open session stays.
        /// </summary>
        internal virtual void ConnectProcessor(TelnetChannelBase channel)
        {
            lock (_channelLock)
            {
                if (_channel != null && _channel.GetState() == ChannelState.Open)
                {
                    channel.Close();
                    throw new TelnetException(TelnetExceptionResourceStrings.AlreadyConnected);
                }
                _channel = channel;
            }
        }

        /// <summary>
        /// Ends a connect that failed: the state goes back to Connected while an earlier session is
        /// open, else to Disconnected.
        /// </summary>
        internal void EndFailedConnect()
        {
            SetState(Channel != null ? ShellSessionState.Connected : ShellSessionState.Disconnected);
        }

        /// <summary>
        /// Closes the session's channel, if any, and sets the state to Disconnected.
        /// </summary>
        public void Close()
        {
            TelnetChannelBase channel;
            lock (_channelLock)
            {
                channel = _channel;
                _channel = null;
            }
            if (channel != null)
            {
                channel.Close();
            }
            SetState(ShellSessionState.Disconnected);
        }
    }
}
