using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  /// <summary>
  /// Each database may have a physical file path on the filesystem.  Multiple paths may be entered to allow each
  /// user to specify the location of the files on their own machine.
  /// These paths may be marked enabled or not by setting the IsEnabled attribute.  The remainder of the
  /// contents of the path take the form of a standard UNC format path.
  /// 
  /// example:
  /// 
  /// <![CDATA[
  ///   <FilePath IsEnabled="false">\\server\share\repository\database</FilePath> 
  /// ]]>
  /// 
  /// </summary>
  public class FilePathInfo : ConfigurationNode
  {
    private FilePathType _Type;
    private bool _IsEnabled;
    private string _FilePath;

    /// <summary>
    /// Paths count as enabled unless the XML says IsEnabled="false".
    /// </summary>
    public FilePathInfo()
    {
      IsEnabled = true;
    }
    #region Properties

    [XmlAttribute]
    public FilePathType Type
    {
      get
      {
        return _Type;
      }
      set
      {
        _Type = value;
      }
    }

    [XmlAttribute]
    public bool IsEnabled
    {
      get
      {
        return _IsEnabled;
      }
      set
      {
        _IsEnabled = value;
      }
    }

    /// <summary>
    /// The path is the element's inner text, as in the class example, and it is stored without any
    /// validation.
    /// </summary>
    [XmlText]
    public string FilePath
    {
      get
      {
        return _FilePath;
      }
      set
      {
        _FilePath = value;
      }
    }
    #endregion
  }
}
