using System;
using System.IO;
using webpay.client;
using Xunit;

public class WebpayTests
{
    [Fact]
    public void ConstructorRefusesEmptyClientIdMissingCertificateAndEmptyPassphrase()
    {
        System.String existing = typeof(WebpayTests).Assembly.Location;
        Assert.Equal("Invalid clientID: ", Assert.Throws<Exception>(() => new Webpay("", existing, "secret")).Message);
        Assert.Equal("Invalid certificate Path: File Not Found at /no/such.p12", Assert.Throws<Exception>(() => new Webpay("TEST0001", "/no/such.p12", "secret")).Message);
        Assert.Equal("Invalid certificate passphrase format.", Assert.Throws<Exception>(() => new Webpay("TEST0001", existing, "")).Message);
    }
}
