/*
 * Maps between CLR types, the DataType enum and concrete values, and checks whether a value can be
 * converted to a given DataType. Numbers stand in for dates as serial day counts, with 2 meaning 1
 * January 1900. ConvertValidate and Convert share the MaxDaysToAdd and MinDaysToAdd bounds so that
 * DateTime.AddDays stays in range. ConvertValidate only answers yes or no. Convert returns the
 * converted value, or the input unchanged when it cannot convert, and rewrites array elements in
 * place.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Fenmetia.Insight.Interfaces.Excel;
using System;
using System.Collections;
using System.Runtime.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Holds only static members; the private constructor prevents instances.
    /// </summary>
    public sealed class DataTypeConvertor 
    {
        private DataTypeConvertor()
        {
        }

        /// <summary>
        /// Whole days from 3 January 1900 to DateTime.MaxValue. MaxValue ends just before midnight,
        /// so subtracting 0.5 before rounding drops that partial day. Convert adds up to this many
        /// days to 1 January 1900, which stays two days short of MaxValue.
        /// </summary>
        private static readonly int MaxDaysToAdd = checked((int)Math.Round(DateTime.MaxValue.Subtract(new DateTime(1900, 1, 3)).TotalDays - 0.5));

        /// <summary>
        /// Lower bound on the same day scale, a negative count reaching back towards
        /// DateTime.MinValue; checked makes the cast throw if the count does not fit in an int.
        /// </summary>
        private static readonly int MinDaysToAdd = checked((int)Math.Round(DateTime.MinValue.Subtract(new DateTime(1900, 1, 3)).TotalDays + 0.5));

        public static DataType GetDataTypeFromType(Type type)
        {
            // Types not listed, such as uint, ulong, char or nullable forms like int?, fall
            // through and return default(DataType).
            DataType result = default(DataType);
            if (type == typeof(string))
            {
                result = DataType.String;
            }
            else if (type == typeof(double) || type == typeof(int) || type == typeof(decimal) || type == typeof(byte) || type == typeof(short) || type == typeof(int) || type == typeof(long) || type == typeof(sbyte) || type == typeof(float))
            {
                result = DataType.Number;
            }
            else if (type == typeof(bool))
            {
                result = DataType.BOOL;
            }
            else if (type == typeof(DateTime))
            {
                result = DataType.Date;
            }
            return result;
        }

        public static Type GetTypeFromDataType(DataType datatype)
        {
            // Any DataType without a case below is returned as typeof(object).
            Type result = typeof(object);
            switch (datatype)
            {
                case DataType.String:
                    result = typeof(string);
                    break;
                case DataType.Number:
                    // Every numeric DataType maps back to double, so typeof(int) passed through
                    // GetDataTypeFromType and then this method comes back as double, not int.
                    result = typeof(double);
                    break;
                case DataType.Date:
                    result = typeof(DateTime);
                    break;
                // Date and DateTime both map to DateTime; only Convert tells them apart, by
                // truncating Date values to midnight.
                case DataType.DateTime:
                    result = typeof(DateTime);
                    break;
                case DataType.BOOL:
                    result = typeof(bool);
                    break;
            }
            return result;
        }
        
        public static bool ConvertValidate(object input, DataType excelDataType)
        {
            var result = default(bool);
            // A null input is always valid, matching Convert, which passes null through.
            if (input == null)
            {
                result = true;
            }
            else
            {
                var isValid = true;
                // Collections, arrays included, are reported valid without their elements being
                // inspected, although Convert converts array elements one by one.
                if (!(input is ICollection))
                {
                    switch (excelDataType)
                    {
                        case DataType.String:
                            // Any value is valid as text because Convert only calls ToString.
                            isValid = true;
                            break;
                        case DataType.Number:
                            double number;
                            // Parsing uses the current culture, the same rule Convert applies to
                            // numbers.
                            if (!double.TryParse(input.ToString(), out number))
                            {
                                isValid = false;
                            }
                            break;
                        case DataType.Date:
                        case DataType.DateTime:
                            // Numeric input, including numeric strings, counts as a serial day
                            // number and must lie between MinDaysToAdd and MaxDaysToAdd; other
                            // input must parse as a date in the current culture.
                            if (Versioned.IsNumeric(RuntimeHelpers.GetObjectValue(input)))
                            {
                                isValid = ((Conversions.ToDouble(input) >= MinDaysToAdd) & (Conversions.ToDouble(input) <= MaxDaysToAdd));
                            }
                            else
                            {
                                var dt = default(DateTime);
                                if (!DateTime.TryParse(input.ToString(), out dt))
                                {
                                    isValid = false;
                                }
                            }
                            break;
                        case DataType.BOOL:
                            // Upper-casing makes 1, 0, true and false match in any letter case;
                            // any other text must satisfy bool.TryParse.
                            var upperText = input.ToString().ToUpper();
			     if ((Operators.CompareString(upperText, "1", false) == 0) || (Operators.CompareString(upperText, "TRUE", false) == 0) || (Operators.CompareString(upperText, "0", false) == 0) || (Operators.CompareString(upperText, "FALSE", false) == 0))
                            {
                                isValid = true;
                            }
                            else
                            {
                                var parsed = false;
                                if (!bool.TryParse(input.ToString(), out parsed))
                                {
                                    isValid = false;
                                }
                            }
                            break;
                    }
                }
                // DataType values without a case leave isValid true.
                result = isValid;
            }
            return result;
        }
        
        public static object Convert(object input, DataType excelDataType)
        {
            object result;
            // Null converts to null whatever the target type.
            if (input == null)
            {
                result = null;
            }
            else
            {
		// A two-dimensional object array is converted cell by cell in place and then returned
		// itself, so the caller's array is modified. Reading the bounds rather than assuming zero
		// lets arrays with other lower bounds work.
		if (input is object[,])
                {
                    var table = (object[,])input;
                    var firstRow = table.GetLowerBound(0);
                    var lastRow = table.GetUpperBound(0);
                    for (var i = firstRow; i <= lastRow; i = checked(i + 1))
                    {
                        var firstColumn = table.GetLowerBound(1);
                        var lastColumn = table.GetUpperBound(1);
                        for (var j = firstColumn; j <= lastColumn; j = checked(j + 1))
                        {
                            // Each cell goes back through Convert, so a cell that cannot be
                            // converted keeps its original value.
                            table[i, j] = RuntimeHelpers.GetObjectValue(Convert(RuntimeHelpers.GetObjectValue(table[i, j]), excelDataType));
                        }
                    }
                }
                else if (input is Array)
                {
                    var array = (Array)input;
                    // Only one-dimensional arrays are walked; arrays of other ranks are returned
                    // untouched.
                    if (array.Rank == 1)
                    {
                        var lowerBound = array.GetLowerBound(0);
                        var upperBound = array.GetUpperBound(0);
                        for (var k = lowerBound; k <= upperBound; k = checked(k + 1))
                        {
                            array.SetValue(RuntimeHelpers.GetObjectValue(Convert(RuntimeHelpers.GetObjectValue(array.GetValue(k)), excelDataType)), k);
                        }
                    }
                }
                else
                {
 		switch (excelDataType)
                    {
                        case DataType.String:
                            // Returns directly; the other cases break out of the switch when they
                            // fail and reach the unchanged-input return below.
                            return input.ToString();
                        case DataType.Number:
				var numberText = input.ToString();
                            double number;
                            // A DateTime becomes its serial day number before parsing. This is the
                            // day difference from 1 January 1900 plus 2, so 1 January 1900 gives 2
                            // and 2 January 1900 gives 3, the inverse of the Date case below.
                            if (input is DateTime)
                            {
                                var serialDate = checked(DateAndTime.DateDiff(DateInterval.Day, new DateTime(1900, 1, 1), Conversions.ToDate(input), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 2L);
                                numberText = serialDate.ToString();
                            }
                            if (double.TryParse(numberText, out number))
                            {
                                return number;
                            }
                            // Text that does not parse as a double falls through, and the input is
                            // returned unchanged.
                            break;
                            case DataType.Date:
                        case DataType.DateTime:
                            var dt = new DateTime(1900, 1, 1);
				if ((Versioned.IsNumeric(RuntimeHelpers.GetObjectValue(input))))
                            {
                                // Serial numbers are offset by 2 so that 2 maps to 1 January 1900.
                                // For example, 3 gives daysToAdd 1 and the date 2 January 1900.
                                // Fractions add time of day, so 3.5 gives noon on that day.
                                var daysToAdd = Conversions.ToDouble(input) - 2.0;
                                // Out-of-range numbers would make AddDays throw, so they leave the
                                // input unchanged instead.
                                if ((daysToAdd < MinDaysToAdd || daysToAdd > MaxDaysToAdd))
                                {
                                    break;
                                }
                                dt = dt.AddDays(daysToAdd);
                                // Date drops any time of day; DateTime keeps it.
                                if (excelDataType == DataType.Date)
                                {
                                    return dt.Date;
                                }
                                return dt;
                            }
			        else if (input is string && DateTime.TryParse(input.ToString(), out dt))
                            {
                                if (excelDataType == DataType.Date)
                                {
                                    return dt.Date;
                                }
                                return dt;
                            }
                            // Reached for input that is neither numeric nor a string, such as an
                            // existing DateTime, and for unparsable strings; both are returned
                            // unchanged.
                            break;
                        case DataType.BOOL:
                            // Only 1, 0, TRUE and FALSE in any letter case convert; any other text
                            // breaks out and is returned unchanged.
                            var upperText = input.ToString().ToUpper();
				if ((Operators.CompareString(upperText, "1", false) == 0) || (Operators.CompareString(upperText, "TRUE", false) == 0))
                            {
                                return true;
                            }
				if ((Operators.CompareString(upperText, "0", false) == 0) || (Operators.CompareString(upperText, "FALSE", false) == 0))
                            {
                                return false;
                            }
                            break;
                    }
                }
                // Arrays, and every value that no case converted, come back as the same object.
                result = input;
            }
            return result;
        }
    }
}
