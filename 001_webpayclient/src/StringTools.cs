using System;

namespace webpay.client
{
    public class StringTools
    {
        /// <summary>
        /// Splits on the delimiter and leaves out empty entries, so "" gives an empty array.
        /// </summary>
        public static System.String[] split(System.String source, System.Char delimiter)
        {
            return source.Split(new System.Char[] { delimiter }, System.StringSplitOptions.RemoveEmptyEntries);
        }
    }
}
