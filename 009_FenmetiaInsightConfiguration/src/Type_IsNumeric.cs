using System;

namespace Fenmetia.Insight.Configuration
{
    public static class Type_IsNumeric
    {
        /// <summary>
        /// Determines whether a type is numeric: any primitive type other than Char, or Decimal.
        /// </summary>
        public static bool IsNumericType(this Type type)
        {
            // && binds tighter than ||, so decimal counts as numeric even though it is not
            // primitive. Bool counts as numeric here.
            return type.IsPrimitive & type != typeof(char) || type == typeof(decimal);
        }
    }
}
