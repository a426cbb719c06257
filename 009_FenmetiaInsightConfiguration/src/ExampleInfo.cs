/*
 * Holds the text content of its XML element in Text, mapped through XmlText; null when unset.
 */
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  public class ExampleInfo
  {
    private string _Text;
  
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
  }
}
