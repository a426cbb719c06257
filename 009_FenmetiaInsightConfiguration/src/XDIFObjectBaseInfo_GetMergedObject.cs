/*
 * Builds a fresh T whose properties come from other where other sets them, and from target
 * otherwise; neither input is changed. Activator.CreateInstance needs T to have a public
 * parameterless constructor. Description, DisplayName and ShortDescription are taken from other
 * only when they are non-blank and differ from the value named in each condition.
 */
using System;
using System.Diagnostics.Contracts;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    internal static class XDIFObjectBaseInfo_GetMergedObject
    {
        public static T GetMergedObject<T>(this T target, IXDIFObjectBase other) where T : XDIFObjectBaseInfo
        {
            DebugUtilities.Requires<ArgumentNullException>(target != null);
            DebugUtilities.Requires<ArgumentNullException>(other != null);

            var result = Activator.CreateInstance<T>();

            result.CategoryName = other.CategoryName ?? target.CategoryName;
            result.ConnectionNo = other.ConnectionNo ?? target.ConnectionNo;
            // Other's Description is used only when it is non-blank and not equal to other.Name,
            // compared case-sensitively. Example: Name "Sales" with Description "Sales" keeps
            // target.Description.
            result.Description = !string.IsNullOrWhiteSpace(other.Description) && 
                Operators.CompareString(other.Description, other.Name, false) != 0
                ? other.Description
                : target.Description;
            result.DisplayName = !string.IsNullOrWhiteSpace(other.DisplayName) &&
                Operators.CompareString(other.DisplayName, other.Name, false) != 0
                ? other.DisplayName
                : target.DisplayName;
            // Int32.MaxValue marks an unset order. Example: other.ItemOrder MaxValue with target 4
            // gives 4, while other.ItemOrder 2 gives 2.
            result.ItemOrder = other.ItemOrder < Int32.MaxValue ? other.ItemOrder : target.ItemOrder;
            result.Options = other.Options ?? target.Options;
            result.Parameters = other.Parameters ?? target.Parameters;
            result.PrefetchQuery = other.PrefetchQuery ?? target.PrefetchQuery;
            result.Query = other.Query ?? target.Query;
            result.ResultQuery = other.ResultQuery ?? target.ResultQuery;
            // ShortDescription is checked against other.Description, not against Name.
            result.ShortDescription = !string.IsNullOrWhiteSpace(other.ShortDescription) &&
                Operators.CompareString(other.ShortDescription, other.Description, false) != 0
                ? other.ShortDescription
                : target.ShortDescription;
            result.Visible = other.Visible ?? target.Visible;
            result.Examples = other.Examples ?? target.Examples;
            result.Extension = target.Extension & other.Extension;
            result.Name = other.Name ?? target.Name;
            result.Parameters = other.Parameters ?? target.Parameters;
            result.Remarks = other.Remarks ?? target.Remarks;

            return result;
        }
    }
}
