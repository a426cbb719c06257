/*
 * Converts a two-dimensional object array into a DataTable, with the first dimension as rows and
 * the second as columns. Each column is named from headers by its zero-based position. A column
 * gets a specific DataType only when all its non-null cells share one numeric type; otherwise it
 * keeps the DataTable default. All columns are created and typed before any row is copied, so
 * typed columns convert values as they are stored.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public static class ObjectArray_ToDataTable
    {
        /// <summary>
        /// Converts an array into a DataTable
        /// </summary>
        public static DataTable ToDataTable(this object[,] target, IEnumerable<string> headers)
        {
            if (target is null)
            {
                throw new ArgumentNullException(nameof(target));
            }

            if (headers is null)
            {
                throw new ArgumentNullException(nameof(headers));
            }

            var result = new DataTable();

            try
            {
                for (var column = target.GetLowerBound(1);
                column <= target.GetUpperBound(1);
                column += 1)
                {
                    // Subtracting the lower bound maps the array column to a header position. When
                    // headers run out, ElementAtOrDefault passes null as the column name.
                    var dataColumn = result.Columns.Add(headers.ElementAtOrDefault(column - target.GetLowerBound(1)));

                    // Try to set the column type based on the first non-null value
                    int row;
                    // The scan stops at the first non-null cell, and row keeps that cell's index
                    // for the type check below.
                    var allRowsEmpty = true;
                    var rowLimit = target.GetUpperBound(0);
                    for (row = target.GetLowerBound(1);
                    row <= rowLimit;
                    row += 1)
                    {
                        if (target[row, column] is object)
                        {
                            allRowsEmpty = false;
                            break;
                        }
                    }

                    // If all the rows are the same, we can specify the column type                
                    if (!allRowsEmpty)
                    {
                        var rowType = target[row, column].GetType();
                        var rowUpperBound = target.GetUpperBound(0);
                        for (int i = row; i <= rowUpperBound; i++)
                        {
                            // Null cells are ignored. Example: cells 1, null, 2 keep Int32. Cells
                            // 1 and 2L, or 1 and "a", set rowType to null and leave the column
                            // untyped.
                            if (target[i, column] is object && !target[i, column].GetType().Equals(rowType))
                            {
                                rowType = null;
                                break;
                            }
                        }

                        // A uniform non-numeric type, such as DateTime, is not applied to the
                        // column either.
                        if (rowType is object && Type_IsNumeric.IsNumericType(rowType))
                        {
                            dataColumn.DataType = rowType;
                        }
                    }

                    dataColumn = null;
                }
            }
            catch (DuplicateNameException ex)
            {
                // A repeated header makes Columns.Add throw DuplicateNameException. Its message is
                // reworded and thrown again as InsightException, without the original exception
                // attached as the inner exception.
                var exceptionMessage = ex.Message.Replace("A column named", "The column")
                    .Replace("already belongs to this DataTable", "is specified more than once");
                throw new InsightException(exceptionMessage);
            }

            for (int i = target.GetLowerBound(0), loopTo = target.GetUpperBound(0); i <= loopTo; i++)
            {
                var row = result.NewRow();
                for (int j = target.GetLowerBound(1), loopTo1 = target.GetUpperBound(1); j <= loopTo1; j++)
                {
                    var objItem = target[i, j];
                    // Null cells are skipped, so the row keeps its default value in that column.
                    if (objItem is object)
                    {
                        row[j - target.GetLowerBound(1)] = RuntimeHelpers.GetObjectValue(objItem);
                    }
                }

                result.Rows.Add(row);
            }

            return result;
        }
    }
}
