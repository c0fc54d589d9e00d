using System;
using ComponentPro.Net;

namespace ComponentPro.Net.Terminal
{
	/// <summary>
	/// Represents a Telnet command-line shell.
	/// </summary>
	public class TelnetShell : ShellBase, IDisposable
	{
		/// <summary>
		/// Specifies the default server port the Telnet protocol runs on.
		/// </summary>
		public const int DefaultPort = 23;

		/// <summary>
		/// Same storage rule as in the terminal class: Proxy creates a WebProxyEx lazily and casts
		/// back with 'as'.
		/// </summary>
		internal ProxyBase webProxy;

		/// <summary>
		/// Written by the ServerName setter, by the four-argument constructor and by
		/// Connect(string, int). The last two store the value as given, without the trim and checks
		/// the setter applies.
		/// </summary>
		private String host;
		/// <summary>
		/// The parameterless constructor leaves this at 0 and host at null. Connect() passes those
		/// on unless ServerName and ServerPort are set first.
		/// </summary>
		private int port;
		/// <summary>
		/// Guards only webProxy inside the Proxy accessors.
		/// </summary>
		private readonly object syncRoot = new object();

		/// <summary>
		/// Constructs a new instance of the <see cref="TelnetShell"/> class.
		/// </summary>
		public TelnetShell()
			: base(TelnetChannelBase.None)
		{
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="TelnetShell"/> class with the specified
		/// server hostname.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not a valid
		/// hostname.
		/// </exception>
		public TelnetShell(String serverName)
			: this(serverName, DefaultPort, null, 60000)
		{
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="TelnetShell"/> class with the specified
		/// server hostname and server port.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not a valid
		/// hostname.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is out of the range of valid port values.
		/// </exception>
		public TelnetShell(String serverName, int serverPort)
			: this(serverName, serverPort, null, 60000)
		{
		}

		/// <summary>
		/// Constructs a new instance of the <see cref="TelnetShell"/> class with the specified
		/// Telnet server name, server port, and proxy instance.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <param name="proxy">
		/// The <see cref="WebProxyEx"/> instance that can manage the different proxy types the <see cref="TelnetShell"/> object supports.
		/// </param>
		/// <param name="timeout">
		/// The time, in milliseconds, to wait for an I/O operation to complete.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not a valid
		/// hostname.
		/// </exception>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is out of the range of valid port values.
		/// </exception>		
		public TelnetShell(String serverName, int serverPort, WebProxyEx proxy, int timeout)
			: base(new TelnetChannel(proxy, serverName, serverPort, timeout))
		{
			// Keeps the values also handed to the base connection object, so a later parameterless
			// Connect() reuses them.
			webProxy = proxy;
			host = serverName;
			port = serverPort;
			// Stored so that every Connect overload passes the same Timeout to TelnetChannel. The three
			// shorter constructors pass 60000 ms.
			Timeout = timeout;
		}

		/// <summary>
		/// Connects to a Telnet server with the <see cref="ServerName"/> and <see cref="ServerPort"/>
		/// specified at design time.
		/// </summary>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <see cref="ServerPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <see cref="ServerName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <see cref="ServerName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public void Connect()
		{
			// The state becomes Connecting first. If ConnectProcessor throws, EndFailedConnect sets it
			// back.
			SetState(ShellSessionState.Connecting);
			try
			{
				// Uses the Proxy getter, so a default WebProxyEx is created when none was assigned.
				ConnectProcessor(new TelnetChannel(Proxy, host, port, Timeout));
			}
			catch
			{
				EndFailedConnect();
				throw;
			}
			SetState(ShellSessionState.Connected);
		}

		/// <summary>
		/// Connects to a Telnet server with the specified server hostname and port and with the <see cref="Timeout"/> 
		/// specified at design time.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public void Connect(String serverName, int serverPort)
		{
			// The fields are overwritten before connecting, so ServerName and ServerPort report
			// these values even if the connection then fails.
			host = serverName;
			port = serverPort;
			// Same sequence as Connect(): a fresh TelnetChannel built from the updated fields.
			Connect();
		}

		/// <summary>
		/// Connects to a Telnet server with the specified server hostname and with the <see cref="ComponentPro.Net.ShellBase.Timeout"/> 
		/// specified at design time.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <see cref="ServerPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <see cref="ServerName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <see cref="ServerName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public void Connect(String serverName)
		{
			// Uses DefaultPort, 23, and also stores it into ServerPort.
			Connect(serverName, DefaultPort);
		}

		/// <summary>
		/// Closes the connection to the current Telnet server.
		/// Calling this method is the same as calling the base class <see cref="ShellBase.Close()"/> method.
		/// </summary>
		/// <exception cref="IOException">
		/// An error occurred while trying to close the shell and the connection on the server.
		/// This exception could be thrown for several reasons, please see the exception message and inner exception for details.
		/// </exception>
		public void Disconnect()
		{
			// Same as calling Close() directly.
			Close();
		}

		#region Public Properties
		/// <summary>
		/// Gets or sets the hostname of the server to which a connection is to be established.
		/// </summary>
		/// <remarks>
		/// Get or set operations on this property, while connected, will have no effect on the existing connection.
		/// </remarks>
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
				// Trimmed first, so an all-blank name fails the empty check, and surrounding
				// spaces are never stored.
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
		/// Gets or sets the Telnet port of the server to which a connection is to be established.
		/// </summary>
		/// <remarks>
		/// Get or set operations on this property, while connected, will have no effect on the existing connection.
		/// </remarks>
		public int ServerPort
		{
			get
			{
				return port;
			}
			set
			{
				// Inclusive range 1 to 65535; 0 is rejected, and on a throw the previous port is
				// kept.
				if (value < 1 || value > 65535)
				{
					throw new ArgumentOutOfRangeException("value", value, "Port is out of range of valid values.");
				}
				port = value;
			}
		}

		/// <summary>
		/// Gets or sets an <see cref="WebProxyEx"/> object used to contact Telnet server from within a firewall. <br></br>
		/// </summary>
		public WebProxyEx Proxy
		{
			get
			{
				lock (syncRoot)
				{
					// The first read creates a default WebProxyEx under the lock, so concurrent
					// readers share one instance.
					if (webProxy == null)
					{
						webProxy = new WebProxyEx();
					}
					return webProxy as WebProxyEx;
				}
			}
			set
			{
				// Null is refused; assign a new WebProxyEx to go back to defaults.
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

		/// <summary>
		/// Releases all resources used by this <see cref="ShellBase"/> object.
		/// </summary>
		public void Dispose()
		{
			// Dispose(true) closes the session. SuppressFinalize then stops the finalizer from
			// running again for this object.
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Releases the resources used by the <see cref="ShellBase"/> class. 
		/// </summary>
		~TelnetShell()
		{
			// The finalizer passes false, which skips Close, because other managed objects may
			// already have been finalized by then.
			Dispose(false);
		}

		/// <summary>
		/// Releases the unmanaged resources used by the <see cref="ShellBase"/> class and optionally releases the
		/// managed resources.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			// Close runs only on the explicit Dispose path, never from the finalizer.
			if (disposing)
			{
				Close();
			}
		}


		/// <summary>
		/// Runs MethodsValidator over the TelnetShellMethods method table used by the async calls.
		/// </summary>
		internal static String ValidateMethods()
		{
			return MethodsValidator.Validate(typeof(TelnetShellMethods));
		}

		/// <summary>
		/// Occurs when the <see cref="ComponentPro.Net.Terminal.TelnetShell.Connect(string, int)"/> operation completed.
		/// </summary>
		public event EventHandler<AsyncMethodCompletedEventArgs> ConnectCompleted;
		/// <summary>
		/// Raises the ConnectCompleted event.
		/// </summary>
		/// <param name="asyncResult">
		/// An IAsyncResult that contains information about the ConnectCompleted event.
		/// </param>
		protected virtual void OnConnectCompleted(IAsyncResult asyncResult)
		{
			// With a SynchronizingObject set, handlers are raised through BeginInvoke and may run
			// after return. Otherwise they run inline on the calling thread.
			if (ConnectCompleted != null)
			{
				if (SynchronizingObject != null)
				{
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
		/// Starts to asynchronously connect to a Telnet server with the specified Telnet server hostname and Telnet server port, using the specified parameters.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <param name="callback">
		/// The AsyncCallback delegate that receives notification when the event completes.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginConnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(String serverName, int serverPort, AsyncCallback callback, object state)
		{
			// The array holds serverName, then serverPort, in the order Connect(string, int) takes
			// them. EndConnect must pass the same TelnetShellMethods.ConnectMethod.
			return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetShellMethods.ConnectMethod, new object[] {serverName, serverPort});
		}

		/// <summary>
		/// Starts to asynchronously connect to a Telnet server with the specified Telnet server hostname and Telnet server port.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginConnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(String serverName, int serverPort, object state)
		{
			// OnConnectCompleted is the callback, so ConnectCompleted is raised when the operation
			// finishes.
			return BeginConnect(serverName, serverPort, OnConnectCompleted, state);
		}

		/// <summary>
		/// Starts to asynchronously connect to a Telnet server with the specified Telnet server hostname and Telnet server port.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="serverPort">
		/// The port of the Telnet server.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginConnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ArgumentOutOfRangeException">
		/// The <paramref name="serverPort"/> is not in the range of valid port values.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(String serverName, int serverPort)
		{
			// Same as the overload above, with a null state.
			return BeginConnect(serverName, serverPort, OnConnectCompleted, null);
		}

		/// <summary>
		/// Starts to asynchronously connect to a Telnet server with the specified Telnet server hostname.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginConnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(String serverName, object state)
		{
			// DefaultPort, 23, fills in the port, and OnConnectCompleted raises the event.
			return BeginConnect(serverName, DefaultPort, OnConnectCompleted, state);
		}

		/// <summary>
		/// Starts to asynchronously connect to a Telnet server with the specified Telnet server hostname.
		/// </summary>
		/// <param name="serverName">
		/// The name of the Telnet server.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginConnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// A connection to the Telnet server has already been established; therefore, the shell object has already been connected.
		/// The Telnet protocol does not support multiple, simultaneous connections.
		/// </exception> <br></br>
		/// <exception cref="SocketException">
		/// <p>The attempt to connect to the Telnet server failed.</p>
		/// <p>-or-</p>
		/// <p>The opening of the Telnet shell failed, either because the server does not
		///	recognize the Telnet protocol or a proxy failure has occurred.</p>
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception> <br></br>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="serverName"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="serverName"/> is an empty string, contains all blanks or is not valid.
		/// </exception>
		public IAsyncResult BeginConnect(String serverName)
		{
			// DefaultPort with a null state; the event is raised as above.
			return BeginConnect(serverName, DefaultPort, OnConnectCompleted, null);
		}

		/// <summary>
		/// Finishes an asynchronous BeginConnect operation.
		/// </summary>
		/// <param name="asyncResult">
		/// The IAsyncResult that identifies which asynchronous operation to finish.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="asyncResult"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="asyncResult"/> did not originate from the BeginConnect method on this object.
		/// </exception> <br></br>
		/// <exception cref="InvalidOperationException">
		/// The EndConnect method is called more than once on the same <paramref name="asyncResult"/>.
		/// </exception>
		public void EndConnect(IAsyncResult asyncResult)
		{
			// Names the same TelnetShellMethods.ConnectMethod that BeginConnect passed.
			AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetShellMethods.ConnectMethod);
		}

		/// <summary>
		/// Occurs when the <see cref="ComponentPro.Net.Terminal.TelnetShell.Disconnect()"/> operation completed.
		/// </summary>
		public event EventHandler<AsyncMethodCompletedEventArgs> DisconnectCompleted;
		/// <summary>
		/// Raises the <see cref="ComponentPro.Net.Terminal.TelnetShell.DisconnectCompleted"/> events.
		/// </summary>
		/// <param name="asyncResult">An IAsyncResult that contains information about the DisconnectCompleted event.</param>
		protected virtual void OnDisconnectCompleted(IAsyncResult asyncResult)
		{
			// Same dispatch rule as OnConnectCompleted.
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
		/// Starts to asynchronously close the connection to the currently connected Telnet server.
		/// </summary>
		/// <param name="callback">
		/// The AsyncCallback delegate that receives notification when the event completes.
		/// </param>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginDisconnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// No active connection to the Telnet server exists; therefore, the shell object has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception>
		public IAsyncResult BeginDisconnect(AsyncCallback callback, object state)
		{
			// Empty argument array, because Disconnect() takes no parameters. EndDisconnect must
			// pass the same TelnetShellMethods.DisconnectMethod.
			return AsyncMethodInvoker.BeginInvoke(this, callback, state, TelnetShellMethods.DisconnectMethod, new object[0]);
		}

		/// <summary>
		/// Starts to asynchronously close the connection to the currently connected Telnet server.
		/// </summary>
		/// <param name="state">
		/// A special state.
		/// </param>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginDisconnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// No active connection to the Telnet server exists; therefore, the shell object has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception>
		public IAsyncResult BeginDisconnect(object state)
		{
			// OnDisconnectCompleted is the callback, so DisconnectCompleted is raised.
			return BeginDisconnect(OnDisconnectCompleted, state);
		}

		/// <summary>
		/// Starts to asynchronously close the connection to the currently connected Telnet server.
		/// </summary>
		/// <returns>
		/// An IAsyncResult that contains information about the BeginDisconnect operation.
		/// </returns>
		/// <exception cref="TelnetException">
		/// No active connection to the Telnet server exists; therefore, the shell object has not been connected.
		/// </exception> <br></br>
		/// <exception cref="ObjectDisposedException">
		/// This object has been disposed of.
		/// </exception>
		public IAsyncResult BeginDisconnect()
		{
			// Same as the overload above, with a null state.
			return BeginDisconnect(OnDisconnectCompleted, null);
		}

		/// <summary>
		/// Finishes an asynchronous BeginDisconnect operation.
		/// </summary>
		/// <param name="asyncResult">
		/// The IAsyncResult that identifies which asynchronous operation to finish.
		/// </param>
		/// <exception cref="ArgumentNullException">
		/// The <paramref name="asyncResult"/> is <b>null</b>.
		/// </exception> <br></br>
		/// <exception cref="ArgumentException">
		/// The <paramref name="asyncResult"/> did not originate from the BeginDisconnect method on this object.
		/// </exception> <br></br>
		/// <exception cref="InvalidOperationException">
		/// The EndDisconnect method is called more than once on the same <paramref name="asyncResult"/>.
		/// </exception>
		public void EndDisconnect(IAsyncResult asyncResult)
		{
			// Names the same TelnetShellMethods.DisconnectMethod that BeginDisconnect passed.
			AsyncMethodInvoker.EndInvoke(this, asyncResult, TelnetShellMethods.DisconnectMethod);
		}
	}
}
