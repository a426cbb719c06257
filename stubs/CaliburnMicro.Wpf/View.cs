// Stand-in for Caliburn.Micro's WPF platform part: the XAML attached properties View.Model and
// Bind.Model (xmlns http://caliburnmicro.com).
namespace Caliburn.Micro;

public static class View
{
    public static readonly DependencyProperty ModelProperty = DependencyProperty.RegisterAttached(
        "Model", typeof(object), typeof(View), new PropertyMetadata(null, OnModelChanged));

    public static readonly DependencyProperty ContextProperty = DependencyProperty.RegisterAttached(
        "Context", typeof(object), typeof(View), new PropertyMetadata(null, OnContextChanged));

    public static readonly DependencyProperty IsGeneratedProperty = DependencyProperty.RegisterAttached(
        "IsGenerated", typeof(bool), typeof(View), new PropertyMetadata(false));

    public static object GetModel(DependencyObject d) => d.GetValue(ModelProperty);

    public static void SetModel(DependencyObject d, object value) => d.SetValue(ModelProperty, value);

    public static object GetContext(DependencyObject d) => d.GetValue(ContextProperty);

    public static void SetContext(DependencyObject d, object value) => d.SetValue(ContextProperty, value);

    public static bool GetIsGenerated(DependencyObject d) => (bool)d.GetValue(IsGeneratedProperty);

    public static void SetIsGenerated(DependencyObject d, bool value) => d.SetValue(IsGeneratedProperty, value);

    private static void OnModelChanged(DependencyObject target, DependencyPropertyChangedEventArgs e)
    {
        if (e.OldValue == e.NewValue)
            return;
        ShowModel(target, e.NewValue, GetContext(target));
    }

    private static void OnContextChanged(DependencyObject target, DependencyPropertyChangedEventArgs e)
    {
        if (e.OldValue == e.NewValue)
            return;
        var model = GetModel(target);
        if (model != null)
            ShowModel(target, model, e.NewValue);
    }

    private static void ShowModel(DependencyObject target, object model, object context)
    {
        if (model == null)
        {
            SetContent(target, null);
            return;
        }
        var view = ViewLocator.LocateForModel(model, target, context);
        ViewModelBinder.Bind(model, view, context);
        SetContent(target, view);
    }

    /// <summary>
    /// Only ContentControl, Decorator (Border included) and Panel targets receive the view in this
    /// stub, and any other type of target is left unchanged. Caliburn.Micro instead sets the
    /// content property that the target's type declares.
    /// </summary>
    private static void SetContent(DependencyObject target, object view)
    {
        switch (target)
        {
            case ContentControl contentControl:
                contentControl.Content = view;
                break;
            case Border border:
                border.Child = view as UIElement;
                break;
            case Decorator decorator:
                decorator.Child = view as UIElement;
                break;
            case Panel panel:
                panel.Children.Clear();
                if (view is UIElement element)
                    panel.Children.Add(element);
                break;
        }
    }
}

public static class Bind
{
    /// <summary>Binds the element's named children to a model without locating a view; the element keeps its own content.</summary>
    public static readonly DependencyProperty ModelProperty = DependencyProperty.RegisterAttached(
        "Model", typeof(object), typeof(Bind), new PropertyMetadata(null, OnModelChanged));

    public static object GetModel(DependencyObject d) => d.GetValue(ModelProperty);

    public static void SetModel(DependencyObject d, object value) => d.SetValue(ModelProperty, value);

    private static void OnModelChanged(DependencyObject target, DependencyPropertyChangedEventArgs e)
    {
        if (e.NewValue == null || target is not FrameworkElement element)
            return;
        if (e.NewValue is IViewAware viewAware)
            viewAware.AttachView(element, null);
        ViewModelBinder.BindNamed(e.NewValue, element);
        element.DataContext = e.NewValue;
    }
}
