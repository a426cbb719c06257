// Stands in for Excel-DNA's core interface (ExcelDna.Integration): the add-in start
// (IExcelAddIn), the Excel application it runs in (ExcelDnaUtil), function registration
// (ExcelIntegration, the attributes), Excel's error values and the C API call (XlCall).
// Excel itself is host/InsightHost with the Excel stand-in; it sets Application and
// CurrentLibrary and listens to Registered.
using System;
using System.Collections.Generic;

namespace ExcelDna.Integration
{
    /// <summary>Excel-DNA calls AutoOpen when it loads the add-in and AutoClose when it unloads it.</summary>
    public interface IExcelAddIn
    {
        void AutoOpen();
        void AutoClose();
    }

    public static class ExcelDnaUtil
    {
        /// <summary>The Excel application the add-in runs in; the host sets it once, before it loads the add-ins.</summary>
        public static object Application { get; set; }

        /// <summary>The stand-in Excel has no Insert Function dialog, so a function is never called from it.</summary>
        public static bool IsInFunctionWizard => false;
    }

    /// <summary>The add-in library as its .dna file names it; the host sets it when it loads the add-ins.</summary>
    public class DnaLibrary
    {
        public DnaLibrary(string name) { Name = name; }
        public string Name { get; }
        public static DnaLibrary CurrentLibrary { get; set; }
    }

    public static class ExcelIntegration
    {
        private static readonly Dictionary<string, Delegate> _functions = new Dictionary<string, Delegate>(StringComparer.OrdinalIgnoreCase);
        private static Func<object, object> _unhandledExceptionHandler;

        /// <summary>Raised for each function or macro registered, with the name Excel knows it by; the host registers it with Excel.</summary>
        public static event Action<string, Delegate> Registered;

        /// <summary>The functions and macros registered so far, by name.</summary>
        public static IReadOnlyDictionary<string, Delegate> Functions => _functions;

        /// <summary>Registers each delegate under its ExcelFunctionAttribute's Name (else its method's name).</summary>
        public static void RegisterDelegates(List<Delegate> delegates, List<object> methodAttributes, List<List<object>> argumentAttributes)
        {
            for (int i = 0; i < delegates.Count; i++)
            {
                var attribute = i < methodAttributes.Count ? methodAttributes[i] as ExcelFunctionAttribute : null;
                var name = string.IsNullOrEmpty(attribute?.Name) ? delegates[i].Method.Name : attribute.Name;
                _functions[name] = delegates[i];
                Registered?.Invoke(name, delegates[i]);
            }
        }

        /// <summary>Sets what a worksheet function that threw gives back to its cell.</summary>
        public static void RegisterUnhandledExceptionHandler(Func<object, object> exceptionHandler) => _unhandledExceptionHandler = exceptionHandler;

        /// <summary>The value a function that threw <paramref name="ex"/> returns: the add-in's handler's answer, else #VALUE!.</summary>
        public static object HandleUnhandledException(Exception ex) =>
            _unhandledExceptionHandler != null ? _unhandledExceptionHandler(ex) : ExcelError.ExcelErrorValue;
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class ExcelFunctionAttribute : Attribute
    {
        public string Name;
        public string Description;
        public string Category;
        public bool IsHidden;
        public bool IsMacroType;
        public bool IsThreadSafe;
        public bool ExplicitRegistration;
        public bool SuppressOverwriteError;
    }

    [AttributeUsage(AttributeTargets.Parameter)]
    public class ExcelArgumentAttribute : Attribute
    {
        public string Name;
        public string Description;
    }

    /// <summary>Excel's error values, numbered as Excel's C API numbers them.</summary>
    public enum ExcelError
    {
        ExcelErrorNull = 0,
        ExcelErrorValue = 15,
        ExcelErrorNA = 42,
    }

    public enum XlReturn
    {
        XlReturnSuccess = 0,
        XlReturnFailed = 32,
    }

    /// <summary>Excel's C API.</summary>
    public static class XlCall
    {
        public const int xlfDeleteMenu = 158;

        /// <summary>
        /// The stand-in Excel has no C API and no classic menu bars, so there is nothing a call can
        /// act on: each fails as the C API does for a command it can't carry out.
        /// </summary>
        public static XlReturn TryExcel(int xlFunction, out object result, params object[] parameters)
        {
            result = ExcelError.ExcelErrorValue;
            return XlReturn.XlReturnFailed;
        }
    }
}
