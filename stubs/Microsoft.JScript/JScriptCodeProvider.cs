// Stand-in for Microsoft.JScript.JScriptCodeProvider (the .NET Framework's JScript compiler, not on
// Mono). It compiles the one kind of source its caller gives it — a JScript package with a class
// whose method returns eval(expr) — into an in-memory class of that name whose method evaluates
// the expression with the Jint JavaScript interpreter (a served package).
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Reflection.Emit;
using System.Text.RegularExpressions;

namespace Microsoft.JScript
{
    public class JScriptCodeProvider : CodeDomProvider
    {
        public override string FileExtension
        {
            get { return "js"; }
        }

        [Obsolete("Callers of the JScript provider use CreateCompiler.")]
        public override ICodeCompiler CreateCompiler()
        {
            return new EvalCompiler();
        }

        [Obsolete("Not supported by the stand-in.")]
        public override ICodeGenerator CreateGenerator()
        {
            // This stub throws, whereas the real provider returns a JScript code generator.
            throw new NotSupportedException();
        }

        private sealed class EvalCompiler : ICodeCompiler
        {
            private static readonly Regex EvalClass = new Regex(
                @"package\s+(?<package>\w+)\s*\{\s*class\s+(?<class>\w+)\s*\{\s*public\s+function\s+(?<method>\w+)\s*\(\s*\w+\s*:\s*String\s*\)\s*:\s*Object\s*\{\s*return\s+eval\s*\(\s*\w+\s*\)\s*;\s*\}\s*\}\s*\}",
                RegexOptions.Singleline);

            /// <summary>
            /// This stub ignores options and builds the assembly in memory only, whereas the real
            /// compiler honours settings such as OutputAssembly and GenerateInMemory.
            /// </summary>
            public CompilerResults CompileAssemblyFromSource(CompilerParameters options, string source)
            {
                var results = new CompilerResults(new TempFileCollection());
                var match = EvalClass.Match(source ?? string.Empty);
                if (!match.Success)
                {
                    results.Errors.Add(new CompilerError(string.Empty, 0, 0, "JS0000", "The JScript stand-in compiles only a package class whose method returns eval of its argument."));
                    return results;
                }
                // package P { class C { public function M(expr : String) : Object { return eval(expr); } } }
                var assembly = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("JScript." + match.Groups["package"].Value + "." + Guid.NewGuid().ToString("N")), AssemblyBuilderAccess.Run);
                var module = assembly.DefineDynamicModule("JScript");
                var type = module.DefineType(match.Groups["package"].Value + "." + match.Groups["class"].Value, TypeAttributes.Public | TypeAttributes.Class);
                type.DefineDefaultConstructor(MethodAttributes.Public);
                var method = type.DefineMethod(match.Groups["method"].Value, MethodAttributes.Public, typeof(object), new[] { typeof(string) });
                var il = method.GetILGenerator();
                il.Emit(OpCodes.Ldarg_1);
                il.Emit(OpCodes.Call, typeof(JScriptEval).GetMethod(nameof(JScriptEval.Eval)));
                il.Emit(OpCodes.Ret);
                type.CreateType();
                results.CompiledAssembly = assembly;
                return results;
            }

            public CompilerResults CompileAssemblyFromSourceBatch(CompilerParameters options, string[] sources)
            {
                // In this stub, more than one source ends in the compile error, whereas the real
                // compiler builds them all into one assembly.
                return CompileAssemblyFromSource(options, sources != null && sources.Length == 1 ? sources[0] : null);
            }

            public CompilerResults CompileAssemblyFromFile(CompilerParameters options, string fileName)
            {
                return CompileAssemblyFromSource(options, File.ReadAllText(fileName));
            }

            public CompilerResults CompileAssemblyFromFileBatch(CompilerParameters options, string[] fileNames)
            {
                return CompileAssemblyFromFile(options, fileNames != null && fileNames.Length == 1 ? fileNames[0] : null);
            }

            public CompilerResults CompileAssemblyFromDom(CompilerParameters options, CodeCompileUnit compilationUnit)
            {
                throw new NotSupportedException();
            }

            public CompilerResults CompileAssemblyFromDomBatch(CompilerParameters options, CodeCompileUnit[] compilationUnits)
            {
                throw new NotSupportedException();
            }
        }
    }

    /// <summary>JScript's eval of an expression, on Jint.</summary>
    public static class JScriptEval
    {
        public static object Eval(string expr)
        {
            return new Jint.Engine().Evaluate(expr ?? string.Empty).ToObject();
        }
    }
}
