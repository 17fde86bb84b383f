/*
 * Carries the success flag and message sent with login events.
 */
using System;

namespace Mitavan.Lib.Credentials
{
    public class LoginCompleteEventArgs : EventArgs
    {
        public bool isAuth { get; set; }

        public string Message { get; set; }
    }
}
