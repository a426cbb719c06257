// Argument checks the files of this library and of 010/015 call (CustomContract.Requires,
// DebugUtilities.Requires(Of T)); they throw where the check fails.
using System;
using System.Runtime.CompilerServices;

// The VB files of this library (Insight.Configuration.VB) were one assembly with the C# files;
// they use its internal members.
[assembly: InternalsVisibleTo("Insight.Configuration.VB")]

namespace Fenmetia.Insight.Configuration
{
    public static class CustomContract
    {
        public static void Requires(bool condition)
        {
            if (!condition) throw new ArgumentException("Precondition failed.");
        }

        public static void Requires(bool condition, string message)
        {
            if (!condition) throw new ArgumentException(message);
        }

        public static void Requires<TException>(bool condition) where TException : Exception, new()
        {
            if (!condition) throw new TException();
        }
    }

    public static class DebugUtilities
    {
        public static void Requires<TException>(bool condition) where TException : Exception, new()
        {
            if (!condition) throw new TException();
        }

        public static void Requires<TException>(bool condition, string message) where TException : Exception
        {
            if (!condition) throw (TException)Activator.CreateInstance(typeof(TException), message);
        }
    }
}
