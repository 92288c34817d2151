using System;

namespace Digits
{
    /// <summary>
    /// Conversions of digit strings.
    /// </summary>
    public class Digits
    {
        /// <summary>
        /// The bytes written as hexadecimal digits, two a byte ("FFA001" or "FF A0 01"); a malformed string throws FormatException.
        /// </summary>
        public byte[] FromHexString(string hex)
        {
            string digits = (hex ?? "").Replace(" ", "").Replace("-", "");
            if (digits.Length == 0 || digits.Length % 2 != 0)
                throw new FormatException("'" + hex + "' is no hexadecimal byte string.");
            byte[] bytes = new byte[digits.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = Convert.ToByte(digits.Substring(i * 2, 2), 16);
            }
            return bytes;
        }
    }
}
