/*
 * Looks up TelnetShell's Connect(string, int) and parameterless Disconnect once, in the static
 * constructor, and keeps the results as read-only MethodInfo fields.
 */
using System;
using System.Reflection;

static class TelnetShellMethods
{
    public static readonly MethodInfo ConnectMethod;
    public static readonly MethodInfo DisconnectMethod;

    static TelnetShellMethods()
    {
        ConnectMethod = typeof(ComponentPro.Net.Terminal.TelnetShell).GetMethod("Connect", new Type[] { typeof(string), typeof(int) });
        DisconnectMethod = typeof(ComponentPro.Net.Terminal.TelnetShell).GetMethod("Disconnect", new Type[0]);
    }
}
