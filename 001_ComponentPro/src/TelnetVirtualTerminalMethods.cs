/*
 * Resolves once, at type load, the parameterless Connect and Disconnect methods that
 * TelnetVirtualTerminal's Begin and End calls pass to AsyncMethodInvoker.
 */
using System;

internal class TelnetVirtualTerminalMethods {
    static TelnetVirtualTerminalMethods() {
        // The empty Type array selects only the no-argument overload.
        ConnectMethod = typeof(ComponentPro.Net.Terminal.TelnetVirtualTerminal).GetMethod("Connect", new Type[] {});
        DisconnectMethod = typeof(ComponentPro.Net.Terminal.TelnetVirtualTerminal).GetMethod("Disconnect", new Type[] {});
    }
    public static readonly System.Reflection.MethodInfo ConnectMethod;

    public static readonly System.Reflection.MethodInfo DisconnectMethod;
}
