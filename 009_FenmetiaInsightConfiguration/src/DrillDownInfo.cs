/*
 * Holds the settings for one drilldown read from XML: caption, sheet and table names, a group
 * marker, a FaceId number and column definitions. It also holds the query kept in the inherited
 * Query property under the element name DrillDownQuery. The public properties carry the XML
 * mapping. Explicit get-only interface members forward to them for code that reads the drilldown
 * through IDrilldown and the related table interfaces.
 */
using System;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  public class DrilldownInfo : XDIFObjectBaseInfo, IDrilldown
  {
    #region Properties

    [XmlAttribute("AutoGenerateColumns")]
    public string AutoGenerateColumns
    {
      get
      {
        return _AutoGenerateColumns;
      }

      set
      {
        _AutoGenerateColumns = value;
      }
    }

    [XmlAttribute("Caption")]
    public string Caption
    {
      get
      {
        return _Caption;
      }

      set
      {
        _Caption = value;
      }
    }

    [XmlAttribute("SheetName")]
    public string SheetName
    {
      get
      {
        return _SheetName;
      }

      set
      {
        _SheetName = value;
      }
    }

    [XmlAttribute]
    public string TableName
    {
      get
      {
        return _TableName;
      }

      set
      {
        _TableName = value;
      }
    }

    [XmlAttribute]
    public bool BeginGroup
    {
      get
      {
        return _BeginGroup;
      }

      set
      {
        _BeginGroup = value;
      }
    }

    [XmlAttribute]
    public UInt16 FaceId
    {
      get
      {
        return _FaceId;
      }

      set
      {
        _FaceId = value;
      }
    }

    [XmlArray("Columns")]
    [XmlArrayItem("Column")]
    public ColumnInfo[] Columns
    {
      get
      {
        return _Columns;
      }
      set
      {
        _Columns = value;
      }
    }

    #endregion

    private string _AutoGenerateColumns;
    private string _Caption;
    private string _SheetName;
    private string _TableName;
    private bool _BeginGroup;
    private UInt16 _FaceId;
    private ColumnInfo[] _Columns;

    /// <summary>
    /// FaceId starts at 462 and BeginGroup at false. XmlSerializer calls this constructor first, so
    /// attributes in the XML replace these values.
    /// </summary>
    public DrilldownInfo()
    {
      BeginGroup = false;
      FaceId = 462;
    }

    /// <summary>
    /// Query used to create a drilldown within the range.
    /// </summary>
    [XmlElement("DrillDownQuery")]
    public QueryInfo DrillDownQuery
    {
      // Reads and writes the base class's Query, so DrillDownQuery and Query are one value. Only
      // the XML element name is DrillDownQuery.
      get
      {
        return Query;
      }
      set
      {
        Query = value;
      }
    }

    #region Implementation of ITable

    string ITable.AutoGenerateColumns
    {
      get { return AutoGenerateColumns; }
    }

    ColumnInfo[] IListTableBase.Columns
    {
      get { return Columns; }
    }

    /// <summary>
    /// Has no setter, so XmlSerializer neither writes nor reads it. It is false for every
    /// drilldown.
    /// </summary>
    public bool ShowEmptyText { get { return false; } }

    #endregion

    #region Implementation of IDrilldown

    string IDrilldown.Caption
    {
      get
      {
        return Caption;
      }
    }

    string IDrilldown.SheetName
    {
      get
      {
        return SheetName;
      }
    }

    string IDrilldown.TableName
    {
      get
      {
        return TableName;
      }
    }

    bool IDrilldown.BeginGroup
    {
      get { return BeginGroup; }
    }

    /// <summary>
    /// The UInt16 widens to int implicitly, so the value stays within 0 to 65535.
    /// </summary>
    int IDrilldown.FaceId
    {
      get { return FaceId; }
    }

    #endregion
  }
}
