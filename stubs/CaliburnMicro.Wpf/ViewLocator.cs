// Stand-in for Caliburn.Micro's WPF platform part: view location by name ("...ViewModel" -> "...View",
// in the model's assembly), with rules the start may add (e.g. a Touch variant of a view).
using System.Reflection;

namespace Caliburn.Micro;

public static class ViewLocator
{
    /// <summary>
    /// Rules tried before the plain name rule: each takes the full view name found by the name
    /// convention and may return another full name to try first (null when it does not apply).
    /// </summary>
    public static readonly List<Func<string, string>> NameTransforms = new();

    /// <summary>The view type for a model type, or null.</summary>
    public static Func<Type, DependencyObject, object, Type> LocateTypeForModelType = (modelType, displayLocation, context) =>
    {
        for (var type = modelType; type != null && type != typeof(object); type = type.BaseType)
        {
            var viewName = ModelNameToViewName(type.FullName);
            if (viewName == null)
                continue;
            if (context != null)
                viewName = viewName.Substring(0, viewName.Length - 4) + "." + context;
            foreach (var candidate in Candidates(viewName))
            {
                var found = FindType(candidate, type.Assembly);
                if (found != null)
                    return found;
            }
        }
        return null;
    };

    /// <summary>Turns "A.B.FooViewModel" into "A.B.FooView"; null when the name follows no rule.</summary>
    public static string ModelNameToViewName(string modelName)
    {
        if (string.IsNullOrEmpty(modelName))
            return null;
        var tick = modelName.IndexOf('`');
        if (tick >= 0)
            modelName = modelName.Substring(0, tick);
        if (modelName.EndsWith("ViewModel", StringComparison.Ordinal))
            return modelName.Substring(0, modelName.Length - "Model".Length);
        if (modelName.EndsWith("Model", StringComparison.Ordinal))
            return modelName.Substring(0, modelName.Length - "Model".Length) + "View";
        return null;
    }

    private static IEnumerable<string> Candidates(string viewName)
    {
        foreach (var transform in NameTransforms)
        {
            var other = transform(viewName);
            if (other != null)
                yield return other;
        }
        yield return viewName;
    }

    private static Type FindType(string fullName, Assembly preferred)
    {
        var type = preferred.GetType(fullName);
        if (type != null)
            return type;
        foreach (var assembly in AssemblySource.Instance)
        {
            type = assembly.GetType(fullName);
            if (type != null)
                return type;
        }
        return null;
    }

    /// <summary>Creates (or reuses) the view for a model.</summary>
    public static Func<object, DependencyObject, object, UIElement> LocateForModel = (model, displayLocation, context) =>
    {
        if (model is UIElement element)
            return element;
        if (model is IViewAware viewAware && viewAware.GetView(context) is FrameworkElement cached && cached is not Window)
        {
            if (cached.Parent is ContentControl oldParent)
                oldParent.Content = null;
            else if (cached.Parent is Panel panel)
                panel.Children.Remove(cached);
            return cached;
        }
        var viewType = LocateTypeForModelType(model.GetType(), displayLocation, context);
        if (viewType == null)
            return new TextBlock { Text = "Cannot find view for " + model.GetType() + "." };
        var view = (UIElement)Activator.CreateInstance(viewType);
        return view;
    };
}

/// <summary>The assemblies searched for views.</summary>
public static class AssemblySource
{
    public static readonly List<Assembly> Instance = new();
}
