using System;
using System.Collections.Generic;
using System.Text;

namespace webpay.client
{
    /// <summary>
    /// The fields of one request or response, kept in the order they were first set. On the wire
    /// a bundle is UTF-8 text, one NAME=VALUE field a line, closed by a line holding END.
    /// </summary>
    public class TransactionBundle
    {
        private const System.String END_MARKER = "END";
        private const System.Char SEPARATOR = '=';

        private List<System.String> names = new List<System.String>();
        private Dictionary<System.String, System.String> values = new Dictionary<System.String, System.String>();

        public System.String[] Names
        {
            get
            {
                return this.names.ToArray();
            }
        }
        /// <summary>
        /// The error the gateway answered with, or null when it answered without one.
        /// </summary>
        public System.String Error
        {
            get
            {
                return this.getValue("ERROR");
            }
        }
        public System.String TxnReference
        {
            get
            {
                return this.getValue("TXNREFERENCE");
            }
        }

        public void setValue(System.String name, System.String val)
        {
            if (!this.values.ContainsKey(name))
            {
                this.names.Add(name);
            }
            this.values[name] = val;
        }
        /// <summary>
        /// Returns null when the name is absent.
        /// </summary>
        public System.String getValue(System.String name)
        {
            System.String val;
            return this.values.TryGetValue(name, out val) ? val : null;
        }
        /// <summary>
        /// The bundle as it is written to the gateway, closed by the end marker. A null value is
        /// written, and read back, as an empty one.
        /// </summary>
        public System.String toEndString()
        {
            return this.join("\n") + END_MARKER + "\n";
        }
        public System.String toLogString()
        {
            return this.join("; ");
        }
        private System.String join(System.String afterField)
        {
            StringBuilder b = new StringBuilder();
            foreach (System.String name in this.names)
            {
                b.Append(name).Append(SEPARATOR).Append(this.values[name]).Append(afterField);
            }
            return b.ToString();
        }
        /// <summary>
        /// Reads one bundle up to its end marker, a byte at a time so that nothing after the marker
        /// is taken from the stream. A stream that ends first, or a line that is no field, is an
        /// IOException.
        /// </summary>
        public static TransactionBundle getTransactionBundle(System.IO.Stream stream)
        {
            TransactionBundle bundle = new TransactionBundle();
            System.IO.MemoryStream line = new System.IO.MemoryStream();
            while (true)
            {
                System.Int32 b = stream.ReadByte();
                if (b < 0)
                {
                    throw new System.IO.IOException("Stream ended before the end of the transaction bundle");
                }
                if (b != '\n')
                {
                    line.WriteByte((System.Byte)b);
                    continue;
                }
                System.String text = Encoding.UTF8.GetString(line.ToArray());
                line.SetLength(0);
                if (text == END_MARKER)
                {
                    return bundle;
                }
                System.Int32 at = text.IndexOf(SEPARATOR);
                if (at < 0)
                {
                    throw new System.IO.IOException("Not a transaction bundle field: " + text);
                }
                bundle.setValue(text.Substring(0, at), text.Substring(at + 1));
            }
        }
    }
}
