using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Fenmetia.Insight.Interfaces.Excel;
using System;
using System.Collections;
using System.Runtime.CompilerServices;

namespace Fenmetia.Insight.Configuration
{
    public sealed class DataTypeConvertor 
    {
        private DataTypeConvertor()
        {
        }

        private static readonly int MaxDaysToAdd = checked((int)Math.Round(DateTime.MaxValue.Subtract(new DateTime(1900, 1, 3)).TotalDays - 0.5));

        private static readonly int MinDaysToAdd = checked((int)Math.Round(DateTime.MinValue.Subtract(new DateTime(1900, 1, 3)).TotalDays + 0.5));

        public static DataType GetDataTypeFromType(Type type)
        {
            DataType result = default(DataType);
            Type type2 = type;
            if (type2 == typeof(string))
            {
                result = DataType.String;
            }
            else if (type2 == typeof(double) || type2 == typeof(int) || type2 == typeof(decimal) || type2 == typeof(byte) || type2 == typeof(short) || type2 == typeof(int) || type2 == typeof(long) || type2 == typeof(sbyte) || type2 == typeof(float))
            {
                result = DataType.Number;
            }
            else if (type2 == typeof(bool))
            {
                result = DataType.BOOL;
            }
            else if (type2 == typeof(DateTime))
            {
                result = DataType.Date;
            }
            return result;
        }

        public static Type GetTypeFromDataType(DataType datatype)
        {
            Type result = typeof(object);
            DataType datatype2 = datatype;
            switch (datatype2)
            {
                case DataType.String:
                    result = typeof(string);
                    break;
                case DataType.Number:
                    result = typeof(double);
                    break;
                case DataType.Date:
                    result = typeof(DateTime);
                    break;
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
            if (input == null)
            {
                result = true;
            }
            else
            {
                var flag = true;
                if (!(input is ICollection))
                {
                    var dataType2 = excelDataType;
                    
                    switch (dataType2)
                    {
                        case DataType.String:
                            flag = true;
                            break;
                        case DataType.Number:
                            double num;
                            if (!double.TryParse(input.ToString(), out num))
                            {
                                flag = false;
                            }
                            break;
                        case DataType.Date:
                        case DataType.DateTime:
                            if (Versioned.IsNumeric(RuntimeHelpers.GetObjectValue(input)))
                            {
                                flag = ((Conversions.ToDouble(input) >= MinDaysToAdd) & (Conversions.ToDouble(input) <= MaxDaysToAdd));
                            }
                            else
                            {
                                var dt = default(DateTime);
                                if (!DateTime.TryParse(input.ToString(), out dt))
                                {
                                    flag = false;
                                }
                            }
                            break;
                        case DataType.BOOL:
                            var str = input.ToString().ToUpper();
			     if ((Operators.CompareString(str, "1", false) == 0) || (Operators.CompareString(str, "TRUE", false) == 0) || (Operators.CompareString(str, "0", false) == 0) || (Operators.CompareString(str, "FALSE", false) == 0))
                            {
                                flag = true;
                            }
                            else
                            {
                                var flag2 = false;
                                if (!bool.TryParse(input.ToString(), out flag2))
                                {
                                    flag = false;
                                }
                            }
                            break;
                    }
                }
                result = flag;
            }
            return result;
        }
        
        public static object Convert(object input, DataType excelDataType)
        {
            object result;
            if (input == null)
            {
                result = null;
            }
            else
            {
		if (input is object[,])
                {
                    var array = (object[,])input;
                    var lowerBound = array.GetLowerBound(0);
                    var upperBound = array.GetUpperBound(0);
                    for (var i = lowerBound; i <= upperBound; i = checked(i + 1))
                    {
                        var lowerBound2 = array.GetLowerBound(1);
                        var upperBound2 = array.GetUpperBound(1);
                        for (var j = lowerBound2; j <= upperBound2; j = checked(j + 1))
                        {
                            array[i, j] = RuntimeHelpers.GetObjectValue(Convert(RuntimeHelpers.GetObjectValue(array[i, j]), excelDataType));
                        }
                    }
                }
                else if (input is Array)
                {
                    var array2 = (Array)input;
                    if (array2.Rank == 1)
                    {
                        var lowerBound3 = array2.GetLowerBound(0);
                        var upperBound3 = array2.GetUpperBound(0);
                        for (var k = lowerBound3; k <= upperBound3; k = checked(k + 1))
                        {
                            array2.SetValue(RuntimeHelpers.GetObjectValue(Convert(RuntimeHelpers.GetObjectValue(array2.GetValue(k)), excelDataType)), k);
                        }
                    }
                }
                else
                {
 		var dataType2 = excelDataType;
                    switch (dataType2)
                    {
                        case DataType.String:
                            return input.ToString();
                        case DataType.Number:
				var value3 = input.ToString();
                            double num;
                            if (input is DateTime)
                            {
                                var value = checked(DateAndTime.DateDiff(DateInterval.Day, new DateTime(1900, 1, 1), Conversions.ToDate(input), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 2L);
                                value3 = value.ToString();
                            }
                            if (double.TryParse(value3, out num))
                            {
                                return num;
                            }
                            break;
                            case DataType.Date:
                        case DataType.DateTime:
                            var dt = new DateTime(1900, 1, 1);
				if ((Versioned.IsNumeric(RuntimeHelpers.GetObjectValue(input))))
                            {
                                var num2 = Conversions.ToDouble(input) - 2.0;
                                if ((num2 < MinDaysToAdd || num2 > MaxDaysToAdd))
                                {
                                    break;
                                }
                                dt = dt.AddDays(num2);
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
                            break;
                        case DataType.BOOL:
                            var text3 = input.ToString().ToUpper();
				if ((Operators.CompareString(text3, "1", false) == 0) || (Operators.CompareString(text3, "TRUE", false) == 0))
                            {
                                return true;
                            }
				if ((Operators.CompareString(text3, "0", false) == 0) || (Operators.CompareString(text3, "FALSE", false) == 0))
                            {
                                return false;
                            }
                            break;
                    }
                }
                result = input;
            }
            return result;
        }
    }
}
