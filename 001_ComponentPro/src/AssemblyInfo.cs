using System;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;

using ComponentPro;

[assembly: AssemblyTitle("ComponentPro.Telnet for .NET")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyProduct("ComponentPro UltimateTelnet Suite")]
[assembly: AssemblyCopyright("Copyright © 2002-2011, ComponentPro, Inc. All rights reserved.")]
[assembly: CLSCompliant(true)]
[assembly: ComVisible(false)]
[assembly: AllowPartiallyTrustedCallers]
[assembly: InternalsVisibleTo("ComponentPro.Telnet.Tests")]
[assembly: SecurityRules(SecurityRuleSet.Level2, SkipVerificationInFullTrust = true)]
[assembly: SuppressMessage("Microsoft.Design", "CA1020:AvoidNamespacesWithFewTypes",
                           Scope="namespace", Target="ComponentPro.Net")]
[assembly: SuppressMessage("Microsoft.Design", "CA1020:AvoidNamespacesWithFewTypes",
                           Scope="namespace", Target="ComponentPro.Net.Terminal")]
