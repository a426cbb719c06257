/*
 * Describes a named feature with a description, a visibility flag and a tree of sub-features read
 * from nested Features and Feature elements. A read-only flag, set internally, is pushed down the
 * tree. Once set, it makes the Description and IsVisible setters throw InvalidOperationException.
 * Clone builds a deep copy of the tree that can be changed again.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  public class FeatureInfo : NamedConfigurationNode, IFeature
  {
    private string _description;
    private bool _isVisible;
    private FeatureInfo[] _SubFeatures;
    private bool _isReadonly;

    public FeatureInfo()
    {
      _isReadonly = false;
    }
    #region Properties

    [XmlAttribute()]
    public string Description
    {
      get
      {
        return _description;
      }
      set
      {
        if (_isReadonly)
        {
          throw new InvalidOperationException("Feature is read-only");
        }
        _description = value;
      }
    }

    [XmlAttribute()]
    public bool IsVisible
    {
      get
      {
        return _isVisible;
      }
      set
      {
        if (_isReadonly)
        {
          throw new InvalidOperationException("Feature is read-only");
        }
        _isVisible = value;
      }
    }
    
    [XmlArray("Features")]
    [XmlArrayItem("Feature")]
    public FeatureInfo[] SubFeatures
    {
      get { return _SubFeatures; }
      set { _SubFeatures = value; }
    }
    #endregion

    #region Implementation of IFeature

    string IFeature.Description
    {
      get { return Description; }
    }

    bool IFeature.IsVisible
    {
      get { return IsVisible; }
    }

    FeatureInfo[] IFeature.SubFeatures
    {
      get { return SubFeatures; }
    }

    [XmlIgnore]
    public bool IsReadOnly
    {
      get { return _isReadonly; }
      // Marks this node and, recursively, every sub-feature present at this moment. Sub-features
      // assigned afterwards keep their own flag. XmlIgnore keeps this flag out of the XML.
      internal set
      {
        _isReadonly = value;
        if (SubFeatures != null)
        {
          foreach (var f in SubFeatures)
          {
            f.IsReadOnly = value;
          }
        }
      }
    }
    #endregion

    protected override object CloneAsObj()
    {
      return Clone();
    }

    /// <summary>
    /// The new node starts writable, so the initializer can assign Description and IsVisible, and
    /// the read-only flag is not copied. Each sub-feature is cloned recursively, and a null
    /// SubFeatures stays null in the copy.
    /// </summary>
    public FeatureInfo Clone()
    {
      var theClone = new FeatureInfo
      {
        Description = Description,
        Extension = Extension,
        IsVisible = IsVisible,
        Name = Name
      };
      if (SubFeatures != null)
      {
        var features = new List<FeatureInfo>();
        foreach (var f in SubFeatures)
        {
          features.Add(f.Clone());
        }
        theClone.SubFeatures = features.ToArray();
      }
      return theClone;
    }
  }
}
