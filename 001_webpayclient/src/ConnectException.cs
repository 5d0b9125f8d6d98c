using System;

namespace webpay.client
{
    /// <summary>
    /// No server in the list could be connected to. It is an IOException, so the status checks
    /// in Webpay.doExecute retry it like any other failure to reach the gateway.
    /// </summary>
    public class ConnectException : System.IO.IOException
    {
        public ConnectException()
        {
        }
        public ConnectException(System.String message) : base(message)
        {
        }
    }
}
