namespace ComponentPro.Net
{
    /// <summary>
    /// Base of the proxies that a session's connection goes through.
    /// </summary>
    public abstract class ProxyBase
    {
        /// <summary>
        /// Creates the socket that connects to a server through this proxy.
        /// </summary>
        internal abstract ProxySocket CreateSocket();
    }

    /// <summary>
    /// A proxy of one of the <see cref="ProxyType"/> kinds; <see cref="ComponentPro.Net.ProxyType.None"/> connects directly.
    /// </summary>
    public class WebProxyEx : ProxyBase
    {
        public string Server { get; set; }

        public int Port { get; set; }

        public string UserName { get; set; }

        public string Password { get; set; }

        public string Domain { get; set; }

        public ProxyType ProxyType { get; set; }

        public ProxyHttpConnectAuthMethod AuthenticationMethod { get; set; }

        internal override ProxySocket CreateSocket()
        {
            return ProxyType == ProxyType.None ? new DirectSocket() : new WebProxySocket(this);
        }
    }

    public enum ProxyType
    {
        None = 0,
        Socks4,
        Socks5,
        HttpConnect
    }

    public enum ProxyHttpConnectAuthMethod
    {
        Basic = 0
    }
}
