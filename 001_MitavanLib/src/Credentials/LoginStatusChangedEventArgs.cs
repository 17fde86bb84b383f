using System;

namespace Mitavan.Lib.Credentials
{
    public class LoginStatusChangedEventArgs : EventArgs
    {
        public LoginStatusChangedEventArgs(string message)
        {
            StatusMessage = message;
        }

        public string StatusMessage { get; set; }
    }
}
