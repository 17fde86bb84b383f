/*
 * Static helpers that turn a string into an Int32, Int64 or Char, each marked for aggressive
 * inlining.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;

namespace DataWarehouseTray
{
    internal static class StringExt
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static Int32 ToInt32(String value)
        {
            return System.Convert.ToInt32(value);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static Int64 ToInt64(String value)
        {
            return System.Convert.ToInt64(value);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static Char ToChar(String value)
        {
            // Only the first character is kept, so "42" gives '4'; an empty string gives the
            // default char '\0' instead of throwing.
            return value.ToCharArray().FirstOrDefault();
        }
    }
}
