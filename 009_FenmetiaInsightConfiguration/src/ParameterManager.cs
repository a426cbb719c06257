/*
 * Sets the query value of each parameter that has an index-based prefetch item from the field
 * values of one data row. Both public overloads turn their source, a DataRow or the current record
 * of an IDataRecord, into an object array, then pass it to one private loop that resolves each
 * parameter's item against those values.
 */
using System;
using System.Linq;
using System.Data;

namespace Fenmetia.Insight.Configuration
{
    public sealed class ParameterManager
    {
        private ParameterManager() 
        { 
        }

        public static void SetPrefetchQueryValues(NamedConfigurationNodeCollection<Parameter> @params, DataRow row)
        {
            object[] fieldValues = row.ItemArray;
            ParameterManager.SetParameterQueryValues(@params, fieldValues);
        }

        public static void SetPrefetchQueryValues(NamedConfigurationNodeCollection<Parameter> @params, IDataRecord reader)
        {
            // The array has one more slot than the field count, and GetValues fills only the first
            // FieldCount slots, so the last slot stays null.
            object[] fieldValues = new object[reader.FieldCount + 1];
            reader.GetValues(fieldValues);
            ParameterManager.SetParameterQueryValues(@params, fieldValues);
        }

        private static void SetParameterQueryValues(NamedConfigurationNodeCollection<Parameter> @params, object[] fieldValues)
        {
            // Parameters whose IndexBasedPrefetchItem is null, empty or whitespace are skipped and
            // keep their current QueryValue.
            foreach(Parameter parameter in @params
                .Where(p => !string.IsNullOrWhiteSpace(p.IndexBasedPrefetchItem))
                .Select(p => p))
            {
                try
                {
                    parameter.QueryValue = FormatStringManager.ResolveIndexBasedFormatString(parameter.IndexBasedPrefetchItem, fieldValues, @params, parameter.DataType);
                }
                catch (Exception ex)
                {
                    // The first failure stops the loop and is rethrown with the parameter's name
                    // and the original exception as its inner exception, while parameters resolved
                    // before it keep their new values.
                    throw new InsightException(string.Format("Unable to resolve the PrefetchItem '{0}' for parameter '{1}'.", parameter.PrefetchItem, parameter.Name), ex);
                }
            }
        }
    }
}
