// A plain stand-in for the payment gateway, which can't be had here; it is not the gateway.
// It speaks the library's wire format (TransactionBundle) over TLS 1.2 on loopback, requires a
// client certificate, and declines every transaction unless a test's own call sets Approve.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

using webpay.client;

namespace webpay.stub
{
    public class GatewayStandIn
    {
        public const System.Int32 DEFAULT_PORT = 3006;
        public const System.String DEFAULT_CERTIFICATE = "stubs/certs/server.p12";
        public const System.String DEFAULT_PASSWORD = "webpay-stub";

        /// <summary>Set only by a test's own call: approve instead of decline.</summary>
        public System.Boolean Approve = false;
        /// <summary>Set only by a test's own call: this many answers to a completion or a STATUS
        /// are not sent, and the connection is dropped instead; a completion's result is kept.</summary>
        public System.Int32 DropAnswers = 0;
        /// <summary>Set only by a test's own call: the protocols the handshake offers.</summary>
        public SslProtocols Protocols = SslProtocols.Tls12;
        /// <summary>The port it listens on, chosen by the system when 0 was asked for.</summary>
        public readonly System.Int32 Port;
        /// <summary>Connections accepted so far.</summary>
        public System.Int32 Connections = 0;

        private System.Net.Sockets.TcpListener listener;
        private X509Certificate2 certificate;
        private Dictionary<System.String, TransactionBundle> results = new Dictionary<System.String, TransactionBundle>();
        private System.Int32 transactions = 0;

        public GatewayStandIn(System.Int32 port, System.String certificatePath, System.String password)
        {
            this.certificate = new X509Certificate2(certificatePath, password);
            this.listener = new System.Net.Sockets.TcpListener(IPAddress.Loopback, port);
            this.listener.Start();
            this.Port = ((IPEndPoint)this.listener.LocalEndpoint).Port;
            new Thread(this.acceptConnections) { IsBackground = true }.Start();
        }
        public void Stop()
        {
            this.listener.Stop();
        }

        public static void Main(System.String[] args)
        {
            GatewayStandIn gateway = new GatewayStandIn(
                args.Length > 0 ? System.Int32.Parse(args[0]) : DEFAULT_PORT,
                args.Length > 1 ? args[1] : DEFAULT_CERTIFICATE,
                args.Length > 2 ? args[2] : DEFAULT_PASSWORD);
            Console.WriteLine("Gateway stand-in listening on localhost:" + gateway.Port + "; it declines every transaction.");
            Thread.Sleep(Timeout.Infinite);
        }

        private void acceptConnections()
        {
            while (true)
            {
                System.Net.Sockets.TcpClient client;
                try
                {
                    client = this.listener.AcceptTcpClient();
                }
                catch (System.Exception)
                {
                    return; // stopped
                }
                Interlocked.Increment(ref this.Connections);
                new Thread(() => this.serve(client)) { IsBackground = true }.Start();
            }
        }
        private void serve(System.Net.Sockets.TcpClient client)
        {
            using (client)
            using (SslStream sslStream = new SslStream(client.GetStream(), false, (sender, cert, chain, errors) => cert != null))
            {
                try
                {
                    sslStream.AuthenticateAsServer(this.certificate, true, this.Protocols, false);
                    while (this.exchange(sslStream))
                    {
                    }
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine("Connection closed: " + ex.Message);
                }
            }
        }
        /// <summary>
        /// Answers one exchange. STATUS gets the stored result of its TXNREFERENCE in one round
        /// trip; any other type gets its fields back with a new reference, then the completion
        /// gets the result. Returns whether the connection stays open for the next exchange.
        /// </summary>
        private System.Boolean exchange(SslStream sslStream)
        {
            TransactionBundle request = TransactionBundle.getTransactionBundle(sslStream);
            Console.WriteLine("Request:  " + request.toLogString());
            if ("STATUS".Equals(request.getValue("TRANSACTIONTYPE"), StringComparison.OrdinalIgnoreCase))
            {
                TransactionBundle stored;
                lock (this.results)
                {
                    this.results.TryGetValue(request.TxnReference ?? "", out stored);
                }
                if (stored == null)
                {
                    stored = new TransactionBundle();
                    stored.setValue("ERROR", "No transaction with TXNREFERENCE [" + request.TxnReference + "]");
                }
                return this.send(sslStream, stored);
            }

            request.setValue("TXNREFERENCE", DateTime.Now.ToString("yyyyMMddHHmmss") + Interlocked.Increment(ref this.transactions).ToString("D6"));
            this.sendData(sslStream, request);

            TransactionBundle result = TransactionBundle.getTransactionBundle(sslStream);
            System.String reference = result.TxnReference;
            result.setValue("RESULT", this.Approve ? "0" : "1");
            result.setValue("RESPONSECODE", this.Approve ? "00" : "05");
            result.setValue("RESPONSETEXT", (this.Approve ? "APPROVED " : "DECLINED ") + result.getValue("TRANSACTIONTYPE") + " " + result.getValue("TOTALAMOUNT"));
            result.setValue("SETTLEMENTDATE", DateTime.Now.ToString("yyyyMMdd"));
            if (this.Approve)
            {
                result.setValue("AUTHCODE", reference.Substring(reference.Length - 6));
            }
            System.Boolean keepAlive = "TRUE".Equals(result.getValue("KEEPALIVE"));
            if (keepAlive)
            {
                result.setValue("SERVERKEEPALIVE", "TRUE");
            }
            lock (this.results)
            {
                this.results[reference] = result;
            }
            return this.send(sslStream, result) && keepAlive;
        }
        /// <summary>
        /// Sends an answer, or drops the connection instead while DropAnswers lasts. Returns
        /// whether it was sent.
        /// </summary>
        private System.Boolean send(SslStream sslStream, TransactionBundle bundle)
        {
            if (this.DropAnswers > 0)
            {
                this.DropAnswers--;
                Console.WriteLine("Dropped the connection instead of the answer to " + bundle.TxnReference);
                return false;
            }
            this.sendData(sslStream, bundle);
            return true;
        }
        private void sendData(SslStream sslStream, TransactionBundle bundle)
        {
            Console.WriteLine("Answer:   " + bundle.toLogString());
            System.Byte[] data = Encoding.UTF8.GetBytes(bundle.toEndString());
            sslStream.Write(data, 0, data.Length);
            sslStream.Flush();
        }
    }
}
