using System;

namespace Mitavan.Lib.Extensions
{
    public static class StringExt
    {
        /// <summary>
        /// Null gives zero; text that is not a whole number or is out of range throws.
        /// </summary>
        public static Int32 ToInt32(this String value)
        {
            return Convert.ToInt32(value);
        }
    }
}
