/*
 * Exception type for Telnet errors; its three constructors pass an optional message and inner
 * exception straight to Exception.
 */
using System;

namespace ComponentPro.Net.Terminal {
    public class TelnetException : Exception {
        public TelnetException() {
        }

        public TelnetException(String message)
            : base(message) {
        }

        public TelnetException(String message, Exception inner)
            : base(message, inner) {
        }
    }
}
