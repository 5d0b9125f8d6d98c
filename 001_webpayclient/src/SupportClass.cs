using System;
using System.Text;

namespace webpay.client
{
    /// <summary>
    /// Conversions between strings, bytes and signed bytes. Strings are UTF-8, the encoding
    /// TransactionBundle.getTransactionBundle reads.
    /// </summary>
    public class SupportClass
    {
        public static System.Byte[] ToByteArray(System.String sourceString)
        {
            return Encoding.UTF8.GetBytes(sourceString);
        }
        public static System.SByte[] ToSByteArray(System.Byte[] byteArray)
        {
            System.SByte[] sbyteArray = new System.SByte[byteArray.Length];
            System.Buffer.BlockCopy(byteArray, 0, sbyteArray, 0, byteArray.Length);
            return sbyteArray;
        }
        public static System.Byte[] ToByteArray(System.SByte[] sbyteArray)
        {
            System.Byte[] byteArray = new System.Byte[sbyteArray.Length];
            System.Buffer.BlockCopy(sbyteArray, 0, byteArray, 0, sbyteArray.Length);
            return byteArray;
        }
    }
}
