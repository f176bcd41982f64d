using System;
using System.Globalization;
using System.Text;

namespace CalmeFen.POS.Helpers
{
    public static class HelperBarcode
    {
        /// <summary>
        /// Reads a scanned code against ClientConfiguration.BarcodeMask, one mask character per
        /// code character: 'S' is a character of the article code, 'C' an integer digit of the
        /// quantity, 'D' a decimal digit of the quantity, 'X' any character, and anything else must
        /// appear as is. Example: mask "20SSSSSCCDDDX" reads "2000012015004" as code "00012" and
        /// quantity 1.500. A code of another length, or a differing fixed character, does not match.
        /// </summary>
        public static BarcodeMaskResult ParseBarcodeMask(string data, string mask)
        {
            var result = new BarcodeMaskResult();
            if (string.IsNullOrEmpty(mask) || data == null || data.Length != mask.Length)
            {
                return result;
            }

            var sku = new StringBuilder();
            var enteros = new StringBuilder();
            var decimales = new StringBuilder();
            for (int i = 0; i < mask.Length; i++)
            {
                char m = mask[i];
                char c = data[i];
                if (m == 'S')
                    sku.Append(c);
                else if ((m == 'C' || m == 'D') && !char.IsDigit(c))
                    return result;
                else if (m == 'C')
                    enteros.Append(c);
                else if (m == 'D')
                    decimales.Append(c);
                else if (m != 'X' && m != c)
                    return result;
            }

            result.Matched = true;
            result.Sku = sku.ToString();
            // Without quantity positions the mask gives no quantity.
            if (enteros.Length + decimales.Length > 0)
            {
                result.Cantidad = decimal.Parse((enteros.Length > 0 ? enteros.ToString() : "0") + "." + (decimales.Length > 0 ? decimales.ToString() : "0"), CultureInfo.InvariantCulture);
            }
            return result;
        }
    }

    public class BarcodeMaskResult
    {
        public bool Matched { get; set; }
        public string Sku { get; set; }
        public decimal? Cantidad { get; set; }
    }
}
