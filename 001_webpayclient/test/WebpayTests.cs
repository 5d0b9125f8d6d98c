/*
 * Drives Webpay through whole transactions against GatewayStandIn: each test builds a request with
 * the webpay helper, may first set the gateway's Approve, DropAnswers or Protocols, and calls
 * execute. It then checks the fields left on the Webpay object, the exception thrown, or the
 * gateway's Connections count.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using webpay.client;
using webpay.stub;
using Xunit;

/// <summary>
/// Webpay as a caller uses it, against the gateway stand-in on loopback. Each test starts its
/// own stand-in on a free port, so no test shares pooled connections with another.
/// </summary>
public class WebpayTests : IDisposable
{
    /// <summary>
    /// Static, so the search upward from the output directory for stubs/certs runs once.
    /// </summary>
    private static readonly System.String certificates = findCertificates();
    /// <summary>
    /// Port 0 lets the system pick a free port, and the constructor starts accepting at once.
    /// </summary>
    private readonly GatewayStandIn gateway = new GatewayStandIn(0, Path.Combine(certificates, "server.p12"), GatewayStandIn.DEFAULT_PASSWORD);

    private static System.String findCertificates()
    {
        DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        while (!Directory.Exists(Path.Combine(dir.FullName, "stubs", "certs")))
        {
            dir = dir.Parent;
        }
        return Path.Combine(dir.FullName, "stubs", "certs");
    }

    public void Dispose()
    {
        this.gateway.Stop();
    }

    private Webpay webpay(System.String servers, System.String transactionType)
    {
        Webpay webpay = new Webpay("TEST0001", Path.Combine(certificates, "client.p12"), GatewayStandIn.DEFAULT_PASSWORD);
        webpay.setServers(servers);
        webpay.setPort(this.gateway.Port);
        webpay.setValue("TRANSACTIONTYPE", transactionType);
        webpay.setValue("TOTALAMOUNT", "12.34");
        webpay.setValue("CARDDATA", "4111111111111111");
        return webpay;
    }

    [Fact]
    public void ConstructorRefusesEmptyClientIdMissingCertificateAndEmptyPassphrase()
    {
        // This file exists, so each case fails only on its one bad argument, and Assert.Throws
        // wants exactly Exception.
        System.String existing = typeof(WebpayTests).Assembly.Location;
        Assert.Equal("Invalid clientID: ", Assert.Throws<Exception>(() => new Webpay("", existing, "secret")).Message);
        Assert.Equal("Invalid certificate Path: File Not Found at /no/such.p12", Assert.Throws<Exception>(() => new Webpay("TEST0001", "/no/such.p12", "secret")).Message);
        Assert.Equal("Invalid certificate passphrase format.", Assert.Throws<Exception>(() => new Webpay("TEST0001", existing, "")).Message);
    }

    [Fact]
    public void PurchaseCompletesAndStatusOfItsReferenceReturnsTheResult()
    {
        this.gateway.Approve = true;
        Webpay purchase = this.webpay("localhost", "PURCHASE");
        purchase.setValue("DEBUG", "ON");
        purchase.execute();

        System.String reference = purchase.getValue("TXNREFERENCE");
        Assert.Equal("0", purchase.getValue("RESULT"));
        Assert.Equal("APPROVED PURCHASE 12.34", purchase.getValue("RESPONSETEXT"));
        Assert.Equal("4111111111111111", purchase.getValue("CARDDATA"));
        // DEBUG is expected to be gone after execute, while the CARDDATA sent comes back
        // unchanged.
        Assert.Null(purchase.getValue("DEBUG"));

        Webpay status = this.webpay("localhost", "STATUS");
        // The gateway answers STATUS from the result it stored under this reference at completion.
        status.setValue("TXNREFERENCE", reference);
        status.execute();
        Assert.Equal(reference, status.getValue("TXNREFERENCE"));
        Assert.Equal("APPROVED PURCHASE 12.34", status.getValue("RESPONSETEXT"));
    }

    [Fact]
    public void StatusOfUnknownReferenceGivesTheErrorAndIOException()
    {
        Webpay status = this.webpay("localhost", "STATUS");
        status.setValue("TXNREFERENCE", "999");
        // The gateway answers with only an ERROR field, so execute must throw yet leave that ERROR
        // readable.
        Assert.Throws<IOException>(() => status.execute());
        Assert.Equal("No transaction with TXNREFERENCE [999]", status.getValue("ERROR"));
    }

    [Fact]
    public void ServerThatDoesNotAnswerIsPassedForTheNextAndNoneAnsweringIsConnectException()
    {
        Webpay purchase = this.webpay("127.0.0.2;localhost", "PURCHASE");
        purchase.execute();
        Assert.Equal("DECLINED PURCHASE 12.34", purchase.getValue("RESPONSETEXT"));

        this.gateway.Stop();
        Assert.Throws<ConnectException>(() => this.webpay("localhost", "PURCHASE").execute());
    }

    [Fact]
    public void GatewayOfferingOnlyTls10IsNotConnectedTo()
    {
        // A handshake offering only TLS 1.0 is expected to fail and surface as ConnectException.
        this.gateway.Protocols = System.Security.Authentication.SslProtocols.Tls;
        Assert.Throws<ConnectException>(() => this.webpay("localhost", "PURCHASE").execute());
    }

    [Fact]
    public void ExecuteThatRunsOutOfTimeIsATimeoutExceptionAndClosesItsConnection()
    {
        // Takes connections and never answers, so each handshake waits out the read timeout
        // (20000 ms in App.config) until execute's own (30000 ms) ends the second one.
        TcpListener silent = new TcpListener(IPAddress.Loopback, 0);
        silent.Start();
        Webpay purchase = this.webpay("localhost;localhost", "PURCHASE");
        purchase.setPort(((IPEndPoint)silent.LocalEndpoint).Port);
        Assert.Throws<TimeoutException>(() => purchase.execute());

        // Both connects made by execute wait in the listener's backlog, and the first is dropped
        // unread.
        silent.AcceptSocket();
        Socket second = silent.AcceptSocket();
        second.ReceiveTimeout = 5000;
        // Receive returns 0 once the client has closed; if the socket is still open, the 5000 ms
        // timeout makes Receive throw and the test fail.
        while (second.Receive(new System.Byte[4096]) > 0)
        {
        }
        silent.Stop();
    }

    [Fact]
    public void SecondTransactionReusesTheKeptAliveConnection()
    {
        Webpay first = this.webpay("localhost", "PURCHASE");
        first.execute();
        Webpay second = this.webpay("localhost", "REFUND");
        second.execute();

        Assert.NotEqual(first.getValue("TXNREFERENCE"), second.getValue("TXNREFERENCE"));
        // The gateway keeps a connection open only when the completion carries KEEPALIVE=TRUE, so
        // one connection means the refund reused the purchase's socket.
        Assert.Equal(1, this.gateway.Connections);
    }

    [Fact]
    public void FailureAfterTheReferenceLeadsToAStatusCheck()
    {
        this.gateway.Approve = true;
        // The completion's answer is dropped but its approved result is stored, so execute must
        // recover it with a STATUS on a new connection, hence two connections.
        this.gateway.DropAnswers = 1;
        Webpay purchase = this.webpay("localhost", "PURCHASE");
        purchase.execute();

        Assert.Equal("0", purchase.getValue("RESULT"));
        Assert.Equal(2, this.gateway.Connections);
    }
}
