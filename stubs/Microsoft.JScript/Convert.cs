// Stand-in for .NET Framework's Microsoft.JScript assembly, which 004_ConsoleApp1 calls as
// Microsoft.JScript.Convert.ToInt32(object): ECMAScript ToNumber, then ToInt32 (truncate, wrap modulo 2^32).
using System;
using System.Globalization;

namespace Microsoft.JScript
{
    public static class Convert
    {
        public static int ToInt32(object value)
        {
            double d = ToNumber(value);
            if (double.IsNaN(d) || double.IsInfinity(d)) return 0;
            return unchecked((int)(long)(Math.Truncate(d) % 4294967296.0));
        }

        static double ToNumber(object value)
        {
            if (value == null || value is DBNull) return 0;
            if (value is bool) return (bool)value ? 1 : 0;
            var c = value as IConvertible;
            if (c != null && c.GetTypeCode() >= TypeCode.SByte && c.GetTypeCode() <= TypeCode.Decimal)
                return System.Convert.ToDouble(value, CultureInfo.InvariantCulture);
            string s = value.ToString().Trim().Trim('\uFEFF');
            if (s == "") return 0;
            if (s.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
            {
                double h = 0;
                foreach (char ch in s.Substring(2))
                {
                    int v = Uri.IsHexDigit(ch) ? Uri.FromHex(ch) : -1;
                    if (v < 0) return double.NaN;
                    h = h * 16 + v;
                }
                return s.Length > 2 ? h : double.NaN;
            }
            double n;
            return double.TryParse(s, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowExponent,
                CultureInfo.InvariantCulture, out n) ? n : double.NaN;
        }
    }
}
