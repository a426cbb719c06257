/*
 * Copies a feature's description, visibility and sub-features once at construction and exposes
 * them read-only.
 */
using Microsoft.VisualBasic;
using Fenmetia.Insight.Configuration;
using System.Runtime.CompilerServices;

namespace Fenmetia.Insight.Configuration {
	public class Feature : NamedConfigurationNode, IFeature
{
	private string _description;
	private bool _isVisible;
	private FeatureInfo[] _subFeatures;
	public Feature (IFeature IFeature) : base (IFeature)
	{
		_description = IFeature.Description;
		_isVisible = IFeature.IsVisible;
		_subFeatures = IFeature.SubFeatures;
	}
	public string Description {
		get {
			// An empty description falls back to the feature's Name.
			if (string.IsNullOrEmpty(_description))
			{
				return Name;
			}
			else
			{
				return _description;
			}
		}
	}
	public bool IsVisible {
		get {
			return _isVisible;
		}
	}
	
	public FeatureInfo[] SubFeatures {
		get {
			return _subFeatures;
		}
	}
}
}
