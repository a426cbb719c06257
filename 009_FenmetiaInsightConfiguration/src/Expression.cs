/*
 * Holds a condition as expression text, an operator and a comparison value. GetResult fills
 * parameter placeholders into the text and evaluates it, turning spreadsheet error results into 0.
 * Resolve then compares that result with Value and stores the outcome in IsTrue, which stays false
 * until Resolve succeeds.
 */
using ActiveDatabaseSoftware.ActiveQueryBuilder;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Fenmetia.Insight;
using Fenmetia.Insight.Configuration;
using System;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Fenmetia.Insight.Configuration {
	public class Expression : NamedConfigurationNode, IExpression
{
	private string _expressionText;
	private string _operator;
	private string _value;
	
	private bool _isTrue;
	
	public Expression(IExpressionBase expressionBase)
	{
		_expressionText = expressionBase.Text;
	}
	public Expression(IExpressionBase expressionBase, string @operator, string value)
	{
		_expressionText = expressionBase.Text;
		_operator = @operator;
		_value = value;
	}
	
	public Expression(IExpression expressionInfo)
	{
		_expressionText = expressionInfo.Text;
		_operator = expressionInfo.Operator;
		_value = expressionInfo.Value;
	}
	
	public bool IsTrue
	{
		get
		{
			return _isTrue;
		}
	}
	public string Operator 
	{
		get 
		{
			return _operator;
		}
	} 
	
	public string Text 
	{
		get 
		{
			return _expressionText;
		}
	} 
	public string Value 
	{
		get 
		{
			return _value;
		}
	}
	
	/// <summary>
	/// An empty prefix throws, because placeholders are written as "{" + prefix + parameter name +
	/// "}".
	/// </summary>
	public object GetResult(string prefix, ParameterCollection @params)
	{
		if (Operators.CompareString(prefix, string.Empty, false) == 0)
		{
			throw new ArgumentException("No provider prefix specified.");
		}
		
		string tmpExpr = _expressionText;
		if (tmpExpr.Contains(prefix))
		{
			foreach (Parameter p in @params)
			{
				// With prefix "P:" and parameter Year whose user value is 2020, "{P:Year}" becomes
				// "\"2020\"". Substitution is skipped entirely when the text never contains the
				// prefix.
				tmpExpr = tmpExpr.Replace("{" + prefix + p.Name + "}", "\"" + Convert.ToString(RuntimeHelpers.GetObjectValue(p.UserValue.Value)) + "\"");
			}
		}
		object result = RuntimeHelpers.GetObjectValue(Evaluator.EvalToObject(tmpExpr));
		
		if (ExcelProviders.Application.IsError(result) || (ExcelProviders.HasThreadSafeApplication && ExcelProviders.ThreadSafeApplication.IsError(result)))
		{
			result = 0;
		}
		return result;
	}
	
	/// <summary>
	/// A null result sets IsTrue to false. For EQ and NEQ, both sides are upper-cased before
	/// comparing, so "yes" EQ "YES" is true. Any other operator leaves IsTrue unchanged.
	/// </summary>
	public void Resolve(string prefix, ParameterCollection @params)
	{
		object vResult = RuntimeHelpers.GetObjectValue(this.GetResult(prefix, @params));
		if (vResult == null)
		{
			_isTrue = false;
			return;
		}
		
		string usedOperator = this.Operator.ToUpper();
		if (Operators.CompareString(usedOperator, "EQ", false) != 0)
		{
			if (Operators.CompareString(usedOperator, "NEQ", false) == 0)
			{
				_isTrue = Operators.CompareString(vResult.ToString().ToUpper(), this.Value.ToUpper(), false) != 0;
			}
		}
		else
		{
			_isTrue = Operators.CompareString(vResult.ToString().ToUpper(), this.Value.ToUpper(), false) == 0;
		}
			
	}

}
}
