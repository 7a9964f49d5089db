/*
 * Carries an HTTP status code and an optional error message as event data; the constructor sets
 * only the status code, so ErrorMessage stays null until a caller assigns it.
 */
using System;
using System.Diagnostics;
using System.Net;

namespace GarbeRen.Revit.AutoDesk_Platform_Services
{
    public class APSErrorEventArgs : EventArgs
    {
        /// <summary>
        /// Hidden from debugger variable windows so that only the matching public properties appear
        /// there.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _ErrorMessage;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private HttpStatusCode _StatusCode;
        public string ErrorMessage
        {
            get => _ErrorMessage;
            set => _ErrorMessage = value;
        }

        public HttpStatusCode StatusCode
        {
            get => _StatusCode;
            set => _StatusCode = value;
        }
 
        public APSErrorEventArgs(HttpStatusCode code) => StatusCode = code;
    }
}
