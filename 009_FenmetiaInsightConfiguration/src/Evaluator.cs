/*
 * Evaluates formula-like strings that begin with '=' and returns everything else unchanged. The
 * static constructor compiles a small JScript class in memory whose Eval method calls JScript
 * eval, and keeps one instance of it for reflection calls. EvalToObject uses
 * ExcelProviders.SpreadsheetGearApplication instead whenever it is set, and holds a shared lock
 * around both engines. The typed helpers convert the result through its string form.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.JScript;

namespace Fenmetia.Insight.Configuration
{
    public partial class Evaluator
    {
        /// <summary>
        /// Shared lock object that serializes every evaluation in the process.
        /// </summary>
        private static object slock;
        private static object _evaluator;
        private static Type _evaluatorType;
        
        private static readonly string _jscriptSource;
        public Evaluator()
        {
        }
        static Evaluator()
        {
	    slock = new object();
            _evaluator = null;
            _evaluatorType = null;
            // The package and class names together form the type name Evaluator.Evaluator that is
            // looked up below.
            _jscriptSource = "package Evaluator " +
                "{" +
                "    class Evaluator" +
                "    {" +
                "        public function Eval(expr : String) : Object " +
                "        { " +
                "            return eval(expr); " +
                "        }" +
                "    }" +
                "} ";
            var jScriptCodeProvider = new JScriptCodeProvider();

            System.CodeDom.Compiler.ICodeCompiler codeCompiler = jScriptCodeProvider.CreateCompiler();
            System.CodeDom.Compiler.CompilerParameters compilerParameters = new System.CodeDom.Compiler.CompilerParameters();

            compilerParameters.GenerateExecutable = false;
            compilerParameters.GenerateInMemory = true;

            System.CodeDom.Compiler.CompilerResults compilerResults = codeCompiler.CompileAssemblyFromSource(compilerParameters, _jscriptSource);

            System.Reflection.Assembly assembly = compilerResults.CompiledAssembly;

            _evaluatorType = assembly.GetType("Evaluator.Evaluator");
            // Runs once, before the class is first used, so every call shares this one compiled
            // instance.
            _evaluator = Activator.CreateInstance(_evaluatorType);
        }
        public static int EvalToInteger(string statement)
        {
            int result;

            // A failed parse leaves result 0, so "=1+2" yields 3, but "=7/2", whose text is 3.5,
            // yields 0.
            int.TryParse(EvalToString(statement).ToString(), out result);

            return result;
        }
        public static double EvalToDouble(string statement)
        {
            double result;

            // Unparsable results give 0; parsing uses the current culture.
            double.TryParse(EvalToString(statement).ToString(), out result);

            return result;
        }
        public static string EvalToString(string statement)
        {
            return RuntimeHelpers.GetObjectValue(EvalToObject(statement)).ToString();
        }
        public static object EvalToObject(string statement)
        {
            object result = statement;
            // Text without a leading '=' is returned as the same string, without evaluation.
            if (statement.StartsWith("="))
            {
                object syncObject = slock;
                ObjectFlowControl.CheckForSyncLockOnValueType(syncObject);
                bool lockTaken = false;
                try
                {
                    System.Threading.Monitor.Enter(syncObject, ref lockTaken);
                    if (ExcelProviders.SpreadsheetGearApplication != null)
                    {
                        // The spreadsheet application receives the statement with its '=' still
                        // attached, as a formula.
                        result = RuntimeHelpers.GetObjectValue(ExcelProviders.SpreadsheetGearApplication.Evaluate(statement));
                    }
                    else
                    {
                        // JScript eval gets the expression without any leading '=' characters, so
                        // "==1+1" becomes "1+1".
                        statement = statement.TrimStart('=');
                        result = RuntimeHelpers.GetObjectValue(_evaluatorType.InvokeMember("Eval", System.Reflection.BindingFlags.InvokeMethod, null, RuntimeHelpers.GetObjectValue(_evaluator), new object[] { statement }));
                    }
                }
                finally
                {
                    // lockTaken ensures Exit runs only if Enter succeeded.
                    if (lockTaken)
                    {
                        System.Threading.Monitor.Exit(syncObject);
                    }
                }
            }
            return result;
        }
    }
}
