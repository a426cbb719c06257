// Stands in for SpreadsheetGear's custom functions: a function the engine's formulas call by
// name, evaluated by the stand-in's evaluator (see Evaluator.cs).
using System;
using System.Collections.Generic;

namespace SpreadsheetGear.CustomFunctions
{
    public enum Volatility { Invariant, Volatile }

    public enum ValueType { Variant, Number, Text, Bool }

    public abstract class Function
    {
        protected Function(string name, Volatility volatility, ValueType returnType)
        {
            if (string.IsNullOrEmpty(name)) throw new ArgumentNullException(nameof(name));
            Name = name;
            Volatility = volatility;
            ReturnType = returnType;
        }

        public string Name { get; }
        public Volatility Volatility { get; }
        public ValueType ReturnType { get; }

        public abstract void Evaluate(IArguments arguments, IValue result);
    }

    /// <summary>The evaluated arguments of a call; a left-out argument is Nothing.</summary>
    public interface IArguments
    {
        int Count { get; }
        object Evaluate(int index);
    }

    /// <summary>Where a custom function puts its result.</summary>
    public interface IValue
    {
        double Number { set; }
        string Text { set; }
        ValueError Error { set; }
    }

    internal sealed class Arguments : IArguments
    {
        private readonly IList<object> _values;
        internal Arguments(IList<object> values) { _values = values; }
        public int Count => _values.Count;
        public object Evaluate(int index) => _values[index];
    }

    internal sealed class Value : IValue
    {
        internal object Result { get; private set; }
        public double Number { set => Result = value; }
        public string Text { set => Result = value; }
        public ValueError Error { set => Result = value; }
    }
}
