// Stand-in for Caliburn.Micro's WPF platform part: binds a view to its model (DataContext, IViewAware)
// and applies the name conventions the camera program's views rely on: an element named like a
// method of the model calls it (Button-like elements on Click, guarded by Can<Name>), an element
// named like a property binds to it (ContentControl content through View.Model, text, items and
// selection, check state, range value, image source); "A_B" names the nested property A.B.
using System.Reflection;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Caliburn.Micro;

public static class ViewModelBinder
{
    public static bool ApplyConventionsByDefault = true;

    public static Action<object, DependencyObject, object> Bind = (viewModel, view, context) =>
    {
        if (view is not FrameworkElement element)
            return;
        if (viewModel is IViewAware viewAware)
            viewAware.AttachView(view, context);
        // A window around a user control gets the same model as its content.
        if (element is Window window && View.GetIsGenerated(window) && window.Content is FrameworkElement content)
            BindNamed(viewModel, content);
        BindNamed(viewModel, element);
        element.DataContext = viewModel;
    };

    internal static void BindNamed(object viewModel, FrameworkElement root)
    {
        if (!ApplyConventionsByDefault || viewModel == null)
            return;
        var modelType = viewModel.GetType();
        foreach (var named in NamedElements(root))
        {
            var name = named.Name;
            var method = modelType.GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .FirstOrDefault(m => m.Name == name && !m.IsSpecialName);
            if (method != null)
            {
                // Each parameter is an element of the view named like it, or the special value of its name.
                if (Message.GetAttach(named) == null)
                    Message.AttachDefault(named, method.Name + "(" + string.Join(",", method.GetParameters()
                        .Select(p => MessageParameter.IsSpecial("$" + p.Name) ? "$" + p.Name : p.Name)) + ")");
                continue;
            }
            var path = name.Replace('_', '.');
            var property = FindProperty(modelType, path, out var propertyType);
            if (property == null)
                continue;
            ApplyPropertyConvention(named, path, property, propertyType, modelType);
        }
    }

    private static PropertyInfo FindProperty(Type type, string path, out Type propertyType)
    {
        PropertyInfo info = null;
        propertyType = null;
        foreach (var part in path.Split('.'))
        {
            if (type == null)
                return null;
            info = type.GetProperty(part, BindingFlags.Public | BindingFlags.Instance);
            if (info == null)
                return null;
            type = info.PropertyType;
        }
        propertyType = type;
        return info;
    }

    /// <summary>The target's own mode (two-way for text, check state, value and selection) where the
    /// property has a public setter, else one-way: a two-way binding to it fails when the view loads.</summary>
    private static BindingMode Mode(PropertyInfo property) => property.GetSetMethod() != null ? BindingMode.Default : BindingMode.OneWay;

    private static void ApplyPropertyConvention(FrameworkElement element, string path, PropertyInfo property, Type propertyType, Type modelType)
    {
        DependencyProperty target = element switch
        {
            Selector => ItemsControl.ItemsSourceProperty,
            ItemsControl => ItemsControl.ItemsSourceProperty,
            ToggleButton => ToggleButton.IsCheckedProperty,
            TextBox => TextBox.TextProperty,
            TextBlock => TextBlock.TextProperty,
            PasswordBox => null,
            RangeBase => RangeBase.ValueProperty,
            Image => Image.SourceProperty,
            ContentControl => View.ModelProperty,
            _ => null,
        };
        if (target == null || HasBinding(element, target))
            return;
        var binding = new Binding(path) { Mode = Mode(property) };
        if (target == TextBox.TextProperty)
            binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
        if (target == View.ModelProperty && !typeof(UIElement).IsAssignableFrom(propertyType) && IsSimple(propertyType))
        {
            // A plain value shows as the content itself.
            if (!HasBinding(element, ContentControl.ContentProperty))
                BindingOperations.SetBinding(element, ContentControl.ContentProperty, binding);
            return;
        }
        BindingOperations.SetBinding(element, target, binding);

        // Items that are models (not plain values) are shown by their own views.
        if (element is ItemsControl items && ItemType(propertyType) is { } itemType && !IsSimple(itemType))
        {
            if (items.ItemTemplate == null && items.ItemTemplateSelector == null && string.IsNullOrEmpty(items.DisplayMemberPath))
                items.ItemTemplate = ModelTemplate;
            if (items is TabControl tabs && tabs.ContentTemplate == null && tabs.ContentTemplateSelector == null)
            {
                tabs.ContentTemplate = ModelTemplate;
                tabs.ItemTemplate = items.ItemTemplate == ModelTemplate ? DisplayNameTemplate : items.ItemTemplate;
            }
        }

        if (element is Selector selector && !HasBinding(selector, Selector.SelectedItemProperty))
        {
            var last = path.Split('.').Last();
            var prefix = path.Contains('.') ? path.Substring(0, path.LastIndexOf('.') + 1) : "";
            foreach (var candidate in new[] { "Active" + Singular(last), "Selected" + Singular(last), "Current" + Singular(last) })
            {
                if (FindProperty(modelType, prefix + candidate, out _) is { } selected)
                {
                    BindingOperations.SetBinding(selector, Selector.SelectedItemProperty, new Binding(prefix + candidate) { Mode = Mode(selected) });
                    break;
                }
            }
        }
    }

    /// <summary>A template that shows an item through the view located for it.</summary>
    private static readonly DataTemplate ModelTemplate = CreateTemplate(View.ModelProperty, new Binding());

    /// <summary>A template that shows an item's DisplayName (tab headers).</summary>
    private static readonly DataTemplate DisplayNameTemplate = CreateTemplate(ContentControl.ContentProperty, new Binding("DisplayName"));

    private static DataTemplate CreateTemplate(DependencyProperty property, Binding binding)
    {
        var factory = new FrameworkElementFactory(typeof(ContentControl));
        factory.SetBinding(property, binding);
        var template = new DataTemplate { VisualTree = factory };
        template.Seal();
        return template;
    }

    private static Type ItemType(Type collectionType)
    {
        if (collectionType == null || collectionType == typeof(string))
            return null;
        var enumerable = collectionType.IsGenericType && collectionType.GetGenericTypeDefinition() == typeof(IEnumerable<>)
            ? collectionType
            : collectionType.GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEnumerable<>));
        return enumerable?.GetGenericArguments()[0];
    }

    private static bool IsSimple(Type type) => type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(decimal)
        || Nullable.GetUnderlyingType(type) is { } inner && IsSimple(inner);

    private static string Singular(string name)
    {
        if (name.EndsWith("ies", StringComparison.Ordinal))
            return name.Substring(0, name.Length - 3) + "y";
        if (name.EndsWith("es", StringComparison.Ordinal) && name.Length > 3 && "sxz".Contains(name[name.Length - 3]))
            return name.Substring(0, name.Length - 2);
        if (name.EndsWith("s", StringComparison.Ordinal))
            return name.Substring(0, name.Length - 1);
        return name;
    }

    private static bool HasBinding(DependencyObject element, DependencyProperty property) =>
        BindingOperations.GetBindingBase(element, property) != null || element.ReadLocalValue(property) != DependencyProperty.UnsetValue;

    /// <summary>The named elements of a view, not entering nested views or templates.</summary>
    internal static IEnumerable<FrameworkElement> NamedElements(FrameworkElement root)
    {
        var queue = new Queue<DependencyObject>();
        var seen = new HashSet<DependencyObject>();
        queue.Enqueue(root);
        while (queue.Count > 0)
        {
            var current = queue.Dequeue();
            if (!seen.Add(current))
                continue;
            if (current is FrameworkElement fe && current != root && !string.IsNullOrEmpty(fe.Name))
                yield return fe;
            if (current != root && current is UserControl or Window)
                continue;
            if (current != root && current is DependencyObject d && View.GetModel(d) != null)
                continue;
            foreach (var child in LogicalTreeHelper.GetChildren(current).OfType<DependencyObject>())
                queue.Enqueue(child);
        }
    }
}
