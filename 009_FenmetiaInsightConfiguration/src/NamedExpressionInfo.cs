/*
 * Maps one named expression from XML: Operator and Value come from attributes, and Text comes from
 * the element's character content. The IExpressionBase and IExpression members are explicit and
 * get-only, and they forward to the public properties. Interface users therefore read the same
 * values but cannot set them. Unset values are null.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  public class NamedExpressionInfo : NamedConfigurationNode, IExpression
  {
    public NamedExpressionInfo()
    {
    }

    #region Properties

    [XmlAttribute]
    public string Operator
    {
      get
      {
        return _Operator;
      }

      set
      {
        _Operator = value;
      }
    }

    [XmlAttribute]
    public string Value
    {
      get
      {
        return _Value;
      }
      set
      {
        _Value = value;
      }
    }

    [XmlText]
    public string Text
    {
      get
      {
        return _Text;
      }
      set
      {
        _Text = value;
      }
    }

    #endregion

    private string _Operator;
    private string _Value;
    private string _Text;

    #region Implementation of IExpressionBase

    string IExpressionBase.Text
    {
      get
      {
        return Text;
      }
    }
    #endregion

    #region Implementation of IExpression

    string IExpression.Operator
    {
      get
      {
        return Operator;
      }
    }

    string IExpression.Value
    {
      get
      {
        return Value;
      }
    }

    #endregion
  }
}
