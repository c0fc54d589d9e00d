using System;
using System.Collections.Generic;
using System.Reflection;

namespace ComponentPro.Net
{
    internal static class MethodsValidator
    {
        /// <summary>
        /// Names the static <see cref="MethodInfo"/> fields of <paramref name="type"/> that are null;
        /// returns null when every method was found.
        /// </summary>
        public static string Validate(Type type)
        {
            List<string> missing = new List<string>();
            foreach (FieldInfo field in type.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
            {
                if (field.FieldType == typeof(MethodInfo) && field.GetValue(null) == null)
                {
                    missing.Add(field.Name);
                }
            }
            return missing.Count == 0 ? null : string.Join(", ", missing.ToArray());
        }
    }

    internal static class CommonShellAlgorithmHelper
    {
        /// <summary>
        /// Tells whether <paramref name="server"/> is a valid host name or IP address.
        /// </summary>
        public static bool IsValidServer(string server)
        {
            return Uri.CheckHostName(server) != UriHostNameType.Unknown;
        }
    }
}
