namespace Fenmetia.Insight.Configuration
{
    public static class XDIFObjectBase_IsVisible
    {
        /// <summary>
        /// Determines if the element should be visible
        /// </summary>
        /// <remarks>
        /// By default, XDIF node elements are visible by default
        /// </remarks>
        public static bool IsVisible(this IXDIFObjectBase target)
        {
            bool result;

            // Only a value that parses as "false" hides the item. Null, empty or other text means
            // the item is visible.
            if(bool.TryParse(target.Visible, out var isVisible))
            {
                result = isVisible;
            }
            else
            {
                result = true;
            }

            return result;
        }
    }
}
