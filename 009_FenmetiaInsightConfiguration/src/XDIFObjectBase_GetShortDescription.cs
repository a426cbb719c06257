namespace Fenmetia.Insight.Configuration
{
    public static class XDIFObjectBase_GetShortDescription
    {
        /// <summary>
        /// Determines the short description for the object, depending on type.
        /// </summary>
        /// <remarks>
        /// Only lists have short descriptions, so it will fallback to Description or Name
        /// </remarks>
        public static string GetShortDescription(this IXDIFObjectBase target)
        {
            string result;

            // The check order matters. A function returns its Name, a list returns its
            // DisplayName, and anything else returns its Description, which may be null.
            if (target is IFunction)
            {
                result = target.Name;
            }
            else if (target is IList)
            {
                result = ((IList)target).DisplayName;
            }
            else
            {
                result = target.Description;
            }

            return result;
        }
    }
}
