using System;
using System.ComponentModel;

using ComponentPro.Net;

namespace ComponentPro.Net.Terminal
{
	/// <summary>
	/// Represents a Telnet virtual terminal, with VT100 emulation.
	/// </summary>
	public class TelnetVirtualTerminal : VirtualTerminalBase
	{
		/// <summary>
		/// Specifies the default server port the Telnet protocol runs on.
		/// </summary>
		public const int DefaultPort = 23;

		/// <summary>
		/// Typed as the internal proxy type. The Proxy getter casts it back with 'as', so a value
		/// here that is not a WebProxyEx reads back through Proxy as null.
		/// </summary>
		internal ProxyBase webProxy;

		/// <summary>
		/// Starts as null. The ServerName setter never stores null or blanks, but Connect passes
		/// this field unchecked, so ServerName must be set before connecting.
		/// </summary>
		private String host;
		/// <summary>
		/// Both constructors set this to DefaultPort. The ServerPort setter keeps it within 1 to
		/// 65535.
		/// </summary>
		private int port;

		/// <summary>
		/// Runs MethodsValidator over the reflected method table that the async Begin/End calls
		/// use, and returns its result unchanged.
		/// </summary>
		internal static String ValidateMethods()
		{
			return MethodsValidator.Validate(typeof(TelnetVirtualTerminalMethods));
		}

		/// <summary>
		/// Occurs when the <see cref="TelnetVirtualTerminal.Connect()"/> operation completed.
		/// </summary>
		public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted;
		/// <summary>
		/// Raises the <see cref="TelnetVirtualTerminal.ConnectCompleted"/> event.
		/// </summary>
		/// <param name="asyncResult">
		/// An <see cref="IAsyncResult"/> that contains information about the <b>ConnectCompleted</b> event.
		/// </param>
		protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
		{
			// With a SynchronizingObject set, handlers are marshalled through it. Otherwise they
			// run synchronously on the thread that calls this method.
			if (ConnectCompleted != null)
			{
				if (SynchronizingObject != null)
				{
					// BeginInvoke does not wait, so handlers may run after this method has
					// returned.
					SynchronizingObject.BeginInvoke(ConnectCompleted,
					                                new object[] {this, new AsyncMethodCompletedEventArgs(asyncResult)});
				}
				else
				{
					ConnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
				}
			}
		}
		/// <summary>
		/// Starts to asynchronously connect to the server with the specified hostname and port.
		/// </summary>
		/// <param name="callback">
		/// The <see cref="AsyncCallback"/> delegate that receives notification when the event completes.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginConnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// A connection has already been established; therefore, the virtual terminal has been connected.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>This exception is thrown for three reasons:</p>
		/// <p>(1) The server hostname could not be resolved.</p>
		/// <p>(2) The socket can connect neither to the specified hostname nor to one of the alternative addresses for the 
		/// specified hostname.</p>
		/// <p>(3) The attempt to open the shell on the server failed, either because the server does not
		///	recognize Telnet protocol or because of a proxy failure.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(AsyncCallback callback, object state)
		{
			// Every BeginConnect overload ends here. The MethodInfo names the operation, and the
			// empty argument array matches the parameterless Connect(). EndConnect must pass the
			// same MethodInfo.
			return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetVirtualTerminalMethods.ConnectMethod, new object[0]);
		}

		/// <summary>
		/// Starts to asynchronously connect to the server with the specified hostname and port.
		/// </summary>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginConnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// A connection has already been established; therefore, the virtual terminal has been connected.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>This exception is thrown for three reasons:</p>
		/// <p>(1) The server hostname could not be resolved.</p>
		/// <p>(2) The socket can connect neither to the specified hostname nor to one of the alternative addresses for the 
		/// specified hostname.</p>
		/// <p>(3) The attempt to open the shell on the server failed, either because the server does not
		///	recognize Telnet protocol or because of a proxy failure.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(object state)
		{
			// OnConnectCompleted is the callback, so ConnectCompleted is raised. A caller using
			// the overload with its own callback does not get the event.
			return BeginConnect(OnConnectCompleted, state);
		}

		/// <summary>
		/// Starts to asynchronously connect to the server with the specified hostname and port.
		/// </summary>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginConnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// A connection has already been established; therefore, the virtual terminal has been connected.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>This exception is thrown for three reasons:</p>
		/// <p>(1) The server hostname could not be resolved.</p>
		/// <p>(2) The socket can connect neither to the specified hostname nor to one of the alternative addresses for the 
		/// specified hostname.</p>
		/// <p>(3) The attempt to open the shell on the server failed, either because the server does not
		///	recognize Telnet protocol or because of a proxy failure.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect()
		{
			// Same as the overload above, with a null state.
			return BeginConnect(OnConnectCompleted, null);
		}
		/// <summary>
		/// Raised by the <see cref="BeginDisconnect(System.AsyncCallback, object)"/> method
		/// when the connection to the server has been closed.
		/// </summary>
		public event EventHandler<AsyncMethodCompletedEventArgs> DisconnectCompleted;
		/// <summary>
		/// Raises the <see cref="DisconnectCompleted"/> event when the connection to the server is no longer active.
		/// </summary>
		/// <param name="asyncResult">
		/// An <see cref="IAsyncResult"/> that contains information about the <b>DisconnectCompleted</b> event.
		/// </param>
		protected virtual void OnDisconnectCompleted(IAsyncResult asyncResult)
		{
			// Same dispatch as OnConnectCompleted: through SynchronizingObject when set, otherwise
			// inline.
			if (DisconnectCompleted != null)
			{
				if (SynchronizingObject != null)
				{
					SynchronizingObject.BeginInvoke(DisconnectCompleted,
					                                new object[] {this, new AsyncMethodCompletedEventArgs(asyncResult)});
				}
				else
				{
					DisconnectCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
				}
			}
		}
		/// <summary>
		/// Starts to asynchronously close the connection to the server.
		/// </summary>
		/// <param name="callback">
		/// The <see cref="AsyncCallback"/> delegate that receives notification when the event completes.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginDisconnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// No active connection exists already; therefore, the virtual terminal has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception>
		public IAsyncResult BeginDisconnect(AsyncCallback callback, object state)
		{
			// Empty argument array, because Disconnect() takes no parameters. EndDisconnect must
			// pass the same DisconnectMethod.
			return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetVirtualTerminalMethods.DisconnectMethod, new object[0]);
		}

		/// <summary>
		/// Starts to asynchronously close the connection to the server.
		/// </summary>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginDisconnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// No active connection exists already; therefore, the virtual terminal has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception>
		public IAsyncResult BeginDisconnect(object state)
		{
			// OnDisconnectCompleted is the callback, so DisconnectCompleted is raised when the
			// operation finishes.
			return BeginDisconnect(OnDisconnectCompleted, state);
		}

		/// <summary>
		/// Starts to asynchronously close the connection to the server.
		/// </summary>
		/// <returns>
		/// An <see cref="IAsyncResult"/> that contains information about the <b>BeginDisconnect</b> operation.
		/// </returns>
		/// <exception cref="TelnetClientException">
		/// No active connection exists already; therefore, the virtual terminal has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception>
		public IAsyncResult BeginDisconnect()
		{
			// Same as the overload above, with a null state.
			return BeginDisconnect(OnDisconnectCompleted, null);
		}

		/// <summary>
		/// Finishes an asynchronous <see cref="Connect()"/> operation.
		/// </summary>
		/// <param name="asyncResult">
		/// The <see cref="IAsyncResult"/> that identifies which asynchronous operation to finish.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="asyncResult"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="asyncResult"/> did not originate from the <see cref="TelnetVirtualTerminal.BeginConnect(object)"/> method on this object.
		/// </exception> <br></br>
		/// <exception cref="InvalidOperationException">
		/// The <see cref="TelnetVirtualTerminal.EndConnect"/> method is called more than once on the same <paramref name="asyncResult"/>.
		/// </exception>
		public void EndConnect(IAsyncResult asyncResult)
		{
			// Names ConnectMethod, the same handle BeginConnect passed, so the End call identifies
			// the operation it finishes.
			AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetVirtualTerminalMethods.ConnectMethod);
		}

		/// <summary>
		/// Finishes an asynchronous <see cref="Disconnect()"/> operation.
		/// </summary>
		/// <param name="asyncResult">
		/// The <see cref="IAsyncResult"/> that identifies which asynchronous operation to finish.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="asyncResult"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="asyncResult"/> did not originate from the <see cref="TelnetVirtualTerminal.BeginDisconnect(object)"/> method on this object.
		/// </exception> <br></br>
		/// <exception cref="InvalidOperationException">
		/// The <see cref="TelnetVirtualTerminal.EndDisconnect"/> method is called more than once on the same <paramref name="asyncResult"/>.
		/// </exception>
		public void EndDisconnect(IAsyncResult asyncResult)
		{
			// Names DisconnectMethod, the same handle BeginDisconnect passed.
			AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetVirtualTerminalMethods.DisconnectMethod);
		}
		/// <summary>
		/// Guards only the lazy creation and the replacement of webProxy in Proxy.
		/// </summary>
		private readonly object syncRoot = new object();

		/// <summary>
		/// Constructs a new instance of the <b>TelnetVirtualTerminal</b> class with the specified number of columns and rows,
		/// with VT100 emulation.
		/// </summary>
		/// <param name="columns">
		/// The number of columns in the virtual terminal.
		/// </param>
		/// <param name="rows">
		/// The number of rows in the virtual terminal.
		/// </param>
		/// <remarks>
		/// The default history line capacity, 300, is used. The number of columns used for all history lines and the command line,
		/// is equal to the number of columns of the virtual terminal. The number of rows used for history lines and the command line,
		/// is equal to the number of rows of the virtual terminal.
		/// </remarks>
		public TelnetVirtualTerminal(int columns, int rows)
			: base(columns, rows)
		{
			// Connect reads port without checking it, so every constructor must leave a valid
			// value. The setter's range check does not run for this assignment.
			port = DefaultPort;
		}
		/// <summary>
		/// Constructs a new instance of the <b>TelnetVirtualTerminal</b> class with the specified number of columns and rows,
		/// and the specified history line capacity, with VT100 emulation.
		/// </summary>
		/// <param name="columns">
		/// The number of columns in the virtual terminal.
		/// </param>
		/// <param name="rows">
		/// The number of rows in the virtual terminal.
		/// </param>
		/// <param name="historyMaxLength">
		/// The maximum number of history lines that can be stored by the virtual terminal.
		/// </param>
		/// <remarks>
		/// The number of columns used for all history lines and command line, is equal to the number of columns of the virtual
		/// terminal. The number of rows used for all the history lines and the command line, is equal to the number of rows of the
		/// virtual terminal.
		/// </remarks>
		public TelnetVirtualTerminal(int columns, int rows, int historyMaxLength)
			: base(columns, rows, historyMaxLength)
		{
			// Same default as the other constructor; the history capacity goes only to the base
			// class.
			port = DefaultPort;
		}

		/// <summary>
		/// Connects to the specified Telnet server using the specified port with the specified columns and rows.
		/// </summary>
		/// <exception cref="TelnetClientException">
		/// A connection has already been established; therefore, the virtual terminal has been connected.
		/// </exception> <br />
		/// <exception cref="SocketException">
		/// <p>This exception is thrown for three reasons:</p>
		/// <p>(1) The server hostname could not be resolved.</p>
		/// <p>(2) The socket can connect neither to the specified hostname nor to one of the alternative addresses for the 
		/// specified hostname.</p>
		/// <p>(3) The attempt to open the shell on the server failed, either because the server does not
		///	recognize Telnet protocol or because of a proxy failure.</p>
		/// </exception> <br />
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br />
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed.
		/// </exception> <br />
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br />
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public void Connect()
		{
			// The state becomes Connecting before the connection object is built. If the call
			// below throws, EndFailedConnect sets it back.
			SetState(ShellSessionState.Connecting);
			try
			{
				// Reads Proxy rather than the field, so a default WebProxyEx exists even if none was
				// assigned. Host, port, Timeout, Columns and Rows are taken as they are at this
				// moment.
				ConnectProcessor(new TelnetChannel(Proxy, host, port, Timeout, TerminalEmulation.Vt100,
					TerminalBuffer, Columns, Rows));
			}
			catch
			{
				EndFailedConnect();
				throw;
			}
			// Reached only when the connect call returns without throwing.
			SetState(ShellSessionState.Connected);
		}

		/// <summary>
		/// Closes the connection with the currently connected Telnet server.
		/// </summary>
		/// <remarks>
		/// If no connection to a Telnet server is open when this method is called, the method does nothing.
		/// </remarks>
		/// <exception cref="IOException">
		/// An error occurred while trying to close the shell and the connection on the server.
		/// This exception could be thrown for several reasons, please see the exception message and inner exception for details.
		/// </exception>
		public void Disconnect()
		{
			Close();
		}

		#region Public properties

		/// <summary>
		/// Gets or sets the server name.
		/// </summary>
		[Category("Behavior")]
		[Description("Specifies the hostname of the server.")]
		[DefaultValue("")]
		public String ServerName
		{
			get
			{
				return host;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("value", "Hostname cannot be null.");
				}
				// Trimmed first, so "  host  " is stored as "host", and an all-blank value fails
				// the empty check rather than the validity check.
				value = value.Trim();
				if (value.Length == 0)
				{
					throw new ArgumentException("Hostname cannot be empty.", "value");
				}
				// A value that CommonShellAlgorithmHelper.IsValidServer rejects throws before assignment, so the previous host
				// is kept.
				if (!CommonShellAlgorithmHelper.IsValidServer(value))
				{
					throw new ArgumentException("Hostname is invalid.", "value");
				}
				host = value;
			}
		}

		/// <summary>
		/// Gets or sets the server port.
		/// </summary>
		public int ServerPort
		{
			get
			{
				return port;
			}
			set
			{
				// Inclusive range 1 to 65535, the largest 16-bit port; 0 is rejected. On a throw
				// the previous port is kept.
				if (value < 1 || value > 65535)
				{
					throw new ArgumentOutOfRangeException("value", value, "Port is out of range of valid values.");
				}
				port = value;
			}
		}

		/// <summary>
		/// Gets or sets an <see cref="WebProxyEx"/> object used to contact Telnet servers from within a firewall.
		/// </summary>
		public WebProxyEx Proxy
		{
			get
			{
				lock (syncRoot)
				{
					// The first read creates a default WebProxyEx under the lock, so threads
					// reading at the same time get the same instance.
					if (webProxy == null)
					{
						webProxy = new WebProxyEx();
					}
					return webProxy as WebProxyEx;
				}
			}
			set
			{
				// Null is refused. To return to defaults, assign a new WebProxyEx.
				if (value == null)
				{
					throw new ArgumentNullException("value");
				}
				lock (syncRoot)
				{
					webProxy = value;
				}
			}
		}
		#endregion
	}
}
