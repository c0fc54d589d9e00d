/*
 * A designer-visible terminal control that opens a Telnet session over a TelnetChannel built from
 * its server, port and proxy settings and the base terminal's buffer and size. Connect checks
 * those settings, moves the state from Connecting to Connected, and calls EndFailedConnect before
 * rethrowing if the channel cannot be set up. The Begin and End methods run Connect and Disconnect
 * through AsyncMethodInvoker, naming each operation by a MethodInfo that
 * TelnetTerminalControlMethods resolves by reflection. Completion events come from the default
 * callbacks and go through SynchronizingObject when one is set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Threading;
using ComponentPro.Net;

using ComponentPro.Resources;
namespace ComponentPro.Net.Terminal
{

    [Description("Telnet Terminal Emulation control.")]
    [ToolboxBitmap(typeof(TelnetTerminalControl), "TelnetTerminalControl.bmp")]
    [ToolboxItem(true)]
    public class TelnetTerminalControl : TerminalControlBase
    {
        private const string ConstDefServer = "";

        private const int ConstTelnetPort = 23;

        /// <summary>
        /// Empty by default, so Connect throws until a host is assigned.
        /// </summary>
        string _server = ConstDefServer;

        int _port = ConstTelnetPort;
        /// <summary>
        /// Null by default and passed to TelnetChannel as it stands.
        /// </summary>
        WebProxyEx _proxy;

        [DefaultValue("")]
        [Category("Behavior")]
        [Description("Gets or sets the server address - either a hostname or a dotted string IP address.")]
        public string ServerName
        {
            get { return this._server; }
            set
            {
                // Null is refused here, but an empty or blank name is accepted and only rejected
                // later, when Connect trims it.
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }
                this._server = value;
            }
        }


        [Description("Gets or sets the server port. Default value is 23.")]
        [Category("Behavior")]
        [DefaultValue(ConstTelnetPort)]
        public int ServerPort
        {
            get { return this._port; }
            // There is no range check here; Connect rejects values outside 1 to 65535, such as 0
            // or 65536.
            set { this._port = value; }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public WebProxyEx Proxy
        {
            get { return this._proxy; }
            set { this._proxy = value; }
        }

        /// <summary>
        /// Hidden from the property grid and IntelliSense, while get and set still go to the base
        /// Text.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override String Text
        {
            get { return base.Text; }
            set { base.Text = value; }
        }



        public TelnetTerminalControl()
        {
            // Sets CR LF as this control's newline type.
            NewLineType = TerminalNewLineType.Crlf;
        }

        public void Connect()
        {
            // Only the Connected state is refused here; any other state goes on to the setting
            // checks.
            if (this.State == ShellSessionState.Connected)
            {
                throw new TelnetException(TelnetExceptionResourceStrings.AlreadyConnected);
            }

            // Trimming turns "  host  " into "host" and "   " into an empty string, which the next
            // check rejects.
            string server = this._server.Trim();

            if (server.Length == 0)
            {
                throw new TelnetException("Hostname cannot be empty.");
            }


            if (!CommonShellAlgorithmHelper.IsValidServer(server))
            {
                throw new TelnetException("Hostname is invalid.");
            }
            if (this._port < 1 || this._port > 65535)
            {
                throw new TelnetException("Port is out of range of valid values.");
            }

            // The state stays Connecting while the channel is built and becomes Connected only
            // after ConnectProcessor returns.
            SetState(ShellSessionState.Connecting);

            try
            {
                // The channel always uses Dumb emulation and takes the current Timeout,
                // TerminalBuffer, Columns and Rows.
                ConnectProcessor(
                                    new TelnetChannel(
                                        Proxy, server, this._port, Timeout, TerminalEmulation.Dumb,
                                        TerminalBuffer, Columns, Rows));
            }
            catch
            {
                // EndFailedConnect runs first, then the bare throw rethrows the original exception
                // with its stack trace.
                EndFailedConnect();
                throw;
            }

            SetState(ShellSessionState.Connected);

        }
        public void Disconnect()
        {
            // Disconnecting is left entirely to the base Close.
            Close();
        }

        internal static string ValidateMethods()
        {
            return MethodsValidator.Validate(typeof(TelnetTerminalControlMethods));
        }

        public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted;

        protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
        {
            if (ConnectCompleted != null)
            {
                if (SynchronizingObject != null)
                {
                    // With a synchronizing object the handler is queued through BeginInvoke, and
                    // the return skips the direct call below.
                    SynchronizingObject.BeginInvoke(ConnectCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                    return;
                }
                ConnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        public IAsyncResult BeginConnect(AsyncCallback callback, object state)
        {
            // Runs Connect through AsyncMethodInvoker with the cached MethodInfo and an empty
            // argument list.
            return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetTerminalControlMethods.ConnectMethod, new object[0]);
        }

        public IAsyncResult BeginConnect(object state)
        {
            // Passes OnConnectCompleted as the callback, so ConnectCompleted is raised when the
            // operation finishes.
            return BeginConnect(new AsyncCallback(OnConnectCompleted), state);
        }

        public IAsyncResult BeginConnect()
        {
            return BeginConnect(new AsyncCallback(OnConnectCompleted), null);
        }

        public event EventHandler<AsyncMethodCompletedEventArgs> DisconnectCompleted;

        protected virtual void OnDisconnectCompleted(IAsyncResult asyncResult)
        {
            if (DisconnectCompleted != null)
            {
                if (SynchronizingObject != null)
                {
                    SynchronizingObject.BeginInvoke(DisconnectCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
                    return;
                }
                DisconnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        public IAsyncResult BeginDisconnect(AsyncCallback callback, object state)
        {
            // Runs Disconnect the same way BeginConnect runs Connect, with no arguments.
            return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetTerminalControlMethods.DisconnectMethod, new object[0]);
        }

        public IAsyncResult BeginDisconnect(object state)
        {
            // Passes OnDisconnectCompleted as the callback, so DisconnectCompleted is raised when
            // the operation finishes.
            return BeginDisconnect(new AsyncCallback(OnDisconnectCompleted), state);
        }

        public IAsyncResult BeginDisconnect()
        {
            return BeginDisconnect(new AsyncCallback(OnDisconnectCompleted), null);
        }

        public void EndConnect(IAsyncResult asyncResult)
        {
            // Takes the IAsyncResult from BeginConnect; the same ConnectMethod is passed so the
            // call matches that operation.
            AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetTerminalControlMethods.ConnectMethod);
        }

        public void EndDisconnect(IAsyncResult asyncResult)
        {
            AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetTerminalControlMethods.DisconnectMethod);
        }

    }
}

/// <summary>
/// Holds reflected handles to the control's Connect and Disconnect, which name the operations for
/// AsyncMethodInvoker and MethodsValidator.
/// </summary>
class TelnetTerminalControlMethods
{
    public TelnetTerminalControlMethods()
    {
    }

    /// <summary>
    /// An empty type array makes GetMethod pick the parameterless overload, and GetMethod gives
    /// null if no such public method exists.
    /// </summary>
    public static readonly MethodInfo ConnectMethod = typeof(ComponentPro.Net.Terminal.TelnetTerminalControl).GetMethod("Connect", new Type[0]);
    public static readonly MethodInfo DisconnectMethod = typeof(ComponentPro.Net.Terminal.TelnetTerminalControl).GetMethod("Disconnect", new Type[0]);
}
