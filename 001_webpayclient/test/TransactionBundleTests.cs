/*
 * Writes bundles with toEndString and reads them back from one shared UTF-8 stream with
 * getTransactionBundle.
 */
using System;
using System.IO;
using System.Text;
using webpay.client;
using Xunit;

public class TransactionBundleTests
{
    private static MemoryStream streamOf(System.String text)
    {
        return new MemoryStream(Encoding.UTF8.GetBytes(text));
    }

    [Fact]
    public void BundlesWrittenWithToEndStringReadBackWholeOneAfterAnother()
    {
        TransactionBundle first = new TransactionBundle();
        first.setValue("TRANSACTIONTYPE", "PURCHASE");
        // The reader splits at the first '=' only, so this value keeps its '=', "; " and two-byte
        // é.
        first.setValue("COMMENT", "a=b; café");
        first.setValue("CLIENTREF", "");
        // This replaces the value but keeps the name's first position, so Names stays three long.
        first.setValue("TRANSACTIONTYPE", "REFUND");
        TransactionBundle second = new TransactionBundle();
        second.setValue("TXNREFERENCE", "42");

        MemoryStream stream = streamOf(first.toEndString() + second.toEndString());
        TransactionBundle read = TransactionBundle.getTransactionBundle(stream);

        Assert.Equal(new[] { "TRANSACTIONTYPE", "COMMENT", "CLIENTREF" }, read.Names);
        foreach (System.String name in first.Names)
        {
            Assert.Equal(first.getValue(name), read.getValue(name));
        }
        Assert.Null(read.getValue("TXNREFERENCE"));
        // The first read stopped right after its END line, so this read starts at the second
        // bundle.
        Assert.Equal("42", TransactionBundle.getTransactionBundle(stream).TxnReference);
    }

    [Fact]
    public void StreamThatEndsBeforeTheEndMarkerFails()
    {
        // With no END line, ReadByte returns -1 before the marker is reached.
        Assert.Throws<IOException>(() => TransactionBundle.getTransactionBundle(streamOf("RESULT=0\n")));
    }
}
