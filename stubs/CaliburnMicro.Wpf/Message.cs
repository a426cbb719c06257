// Stand-in for Caliburn.Micro's WPF platform part: the Message.Attach attached property
// ("[Event E] = [Action M($eventArgs, $source, ...)]; ..." or just "M"), the action it invokes on the
// element's DataContext with its parameters (special values, literals, or the values of elements
// named in them), and ActionExecutionContext.
using System.ComponentModel;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Controls.Primitives;

namespace Caliburn.Micro;

public class ActionExecutionContext
{
    public FrameworkElement Source { get; set; }

    public object EventArgs { get; set; }

    public object Target { get; set; }

    public MethodInfo Method { get; set; }

    public DependencyObject View { get; set; }

    public string Message { get; set; }
}

public static class Message
{
    public static readonly DependencyProperty AttachProperty = DependencyProperty.RegisterAttached(
        "Attach", typeof(string), typeof(Message), new PropertyMetadata(null, OnAttachChanged));

    private static readonly DependencyProperty HandlersProperty = DependencyProperty.RegisterAttached(
        "Handlers", typeof(List<Action>), typeof(Message), new PropertyMetadata(null));

    /// <summary>
    /// Only the Event trigger form is read here. A bracketed part in any other form does not match,
    /// so the whole part is hooked as a method name on the element's default event. Caliburn.Micro
    /// instead lets Parser.CreateTrigger be replaced to read other trigger forms.
    /// </summary>
    private static readonly Regex Trigger = new(@"^\s*\[\s*Event\s+(?<event>\w+)\s*\]\s*=\s*\[\s*Action\s+(?<action>.+)\]\s*$");

    public static string GetAttach(DependencyObject d) => (string)d.GetValue(AttachProperty);

    public static void SetAttach(DependencyObject d, string value) => d.SetValue(AttachProperty, value);

    private static void OnAttachChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d.GetValue(HandlersProperty) is List<Action> old)
            old.ForEach(detach => detach());
        var handlers = new List<Action>();
        d.SetValue(HandlersProperty, handlers);
        if (e.NewValue is not string text || d is not FrameworkElement element)
            return;
        foreach (var part in SplitMessages(text))
        {
            var match = Trigger.Match(part);
            if (match.Success)
                handlers.Add(Hook(element, match.Groups["event"].Value, match.Groups["action"].Value.Trim()));
            else if (!string.IsNullOrWhiteSpace(part))
                handlers.Add(Hook(element, DefaultEvent(element), part.Trim()));
        }
    }

    /// <summary>Hooks a method to the default event of an element (the name convention's use).</summary>
    internal static void AttachDefault(FrameworkElement element, string action)
    {
        var handlers = element.GetValue(HandlersProperty) as List<Action> ?? new List<Action>();
        element.SetValue(HandlersProperty, handlers);
        handlers.Add(Hook(element, DefaultEvent(element), action));
    }

    private static IEnumerable<string> SplitMessages(string text)
    {
        var depth = 0;
        var start = 0;
        for (var i = 0; i < text.Length; i++)
        {
            if (text[i] == '[' || text[i] == '(') depth++;
            else if (text[i] == ']' || text[i] == ')') depth--;
            else if (text[i] == ';' && depth == 0)
            {
                yield return text.Substring(start, i - start);
                start = i + 1;
            }
        }
        yield return text.Substring(start);
    }

    private static string DefaultEvent(FrameworkElement element) => element switch
    {
        ButtonBase => "Click",
        MenuItem => "Click",
        TextBox => "TextChanged",
        Selector => "SelectionChanged",
        _ => "MouseLeftButtonUp",
    };

    private static Action Hook(FrameworkElement element, string eventName, string action)
    {
        var open = action.IndexOf('(');
        var methodName = (open < 0 ? action : action.Substring(0, open)).Trim();
        var parameters = open < 0
            ? Array.Empty<string>()
            : action.Substring(open + 1, action.LastIndexOf(')') - open - 1).Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        var eventInfo = element.GetType().GetEvent(eventName)
            ?? throw new InvalidOperationException($"{element.GetType().Name} has no event {eventName}.");
        var invoke = typeof(Message).GetMethod(nameof(Invoke), BindingFlags.NonPublic | BindingFlags.Static);
        // A handler of the event's own delegate type that forwards the event arguments.
        var sender = System.Linq.Expressions.Expression.Parameter(typeof(object), "sender");
        var args = System.Linq.Expressions.Expression.Parameter(eventInfo.EventHandlerType.GetMethod("Invoke").GetParameters()[1].ParameterType, "e");
        var call = System.Linq.Expressions.Expression.Call(invoke,
            System.Linq.Expressions.Expression.Constant(element),
            System.Linq.Expressions.Expression.Constant(methodName),
            System.Linq.Expressions.Expression.Constant(parameters),
            System.Linq.Expressions.Expression.Convert(args, typeof(object)));
        var handler = System.Linq.Expressions.Expression.Lambda(eventInfo.EventHandlerType, call, sender, args).Compile();
        eventInfo.AddEventHandler(element, handler);

        // A guard is applied only to an action without parameters, and only as a bool property
        // named Can plus the method name. Caliburn.Micro also accepts a Can method as a guard and
        // checks guards for actions that take parameters.
        if (element is UIElement && parameters.Length == 0)
            UpdateAvailability(element, methodName);
        return () => eventInfo.RemoveEventHandler(element, handler);
    }

    /// <summary>Keeps IsEnabled in step with a Can&lt;Method&gt; property of the target, where there is one.</summary>
    private static void UpdateAvailability(FrameworkElement element, string methodName)
    {
        void Apply()
        {
            var target = element.DataContext;
            var guard = target?.GetType().GetProperty("Can" + methodName);
            if (guard != null && guard.PropertyType == typeof(bool))
                element.IsEnabled = (bool)guard.GetValue(target);
        }

        INotifyPropertyChanged observed = null;
        PropertyChangedEventHandler changed = (s, e) =>
        {
            if (string.IsNullOrEmpty(e.PropertyName) || e.PropertyName == "Can" + methodName)
                element.Dispatcher.BeginInvoke(Apply);
        };
        void Observe()
        {
            if (observed != null)
                observed.PropertyChanged -= changed;
            observed = element.DataContext as INotifyPropertyChanged;
            if (observed != null)
                observed.PropertyChanged += changed;
            Apply();
        }

        element.DataContextChanged += (s, e) => Observe();
        Observe();
    }

    private static void Invoke(FrameworkElement source, string methodName, string[] parameters, object eventArgs)
    {
        // The target is the nearest DataContext up the tree that has the method (so an element in
        // an item template reaches the view's model).
        object target = null;
        MethodInfo method = null;
        for (DependencyObject current = source; current != null && method == null; current = Parent(current))
        {
            if (current is not FrameworkElement element || element.DataContext == null)
                continue;
            method = element.DataContext.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .FirstOrDefault(m => m.Name == methodName && m.GetParameters().Length == parameters.Length);
            target = element.DataContext;
        }
        if (method == null)
            throw new InvalidOperationException($"No target found for method {methodName} with {parameters.Length} parameters.");
        var context = new ActionExecutionContext
        {
            Source = source,
            EventArgs = eventArgs,
            Target = target,
            Method = method,
            View = FindView(source),
            Message = methodName,
        };
        var formal = method.GetParameters();
        var values = new object[parameters.Length];
        for (var i = 0; i < parameters.Length; i++)
            values[i] = Coerce(Evaluate(parameters[i], context), formal[i].ParameterType);

        // Only a Task return value is used here: a fault in it is rethrown on the UI thread. An
        // IResult, or a sequence of them, is not run as a coroutine the way Caliburn.Micro runs
        // it.
        var result = method.Invoke(target, values);
        if (result is Task task)
            task.ContinueWith(t => Execute.OnUIThread(() => throw t.Exception.InnerException), TaskContinuationOptions.OnlyOnFaulted);
    }

    private static DependencyObject Parent(DependencyObject element) => element switch
    {
        ContextMenu menu => menu.PlacementTarget,
        System.Windows.Media.Visual or System.Windows.Media.Media3D.Visual3D => System.Windows.Media.VisualTreeHelper.GetParent(element) ?? LogicalTreeHelper.GetParent(element),
        _ => LogicalTreeHelper.GetParent(element),
    };

    private static DependencyObject FindView(DependencyObject element)
    {
        DependencyObject current = element;
        while (current != null)
        {
            if (current is UserControl or Window)
                return current;
            current = Parent(current);
        }
        return element;
    }

    private static object Evaluate(string parameter, ActionExecutionContext context)
    {
        switch (MessageParameter.Kind(parameter))
        {
            case MessageParameterKind.Special:
                switch (parameter.ToLowerInvariant())
                {
                    case "$eventargs": return context.EventArgs;
                    case "$executioncontext": return context;
                    case "$datacontext": return context.Source.DataContext;
                    case "$view": return context.View;
                    default: return context.Source; // $source, $this
                }
            case MessageParameterKind.Literal:
                return MessageParameter.LiteralText(parameter);
        }
        // A name: the value of the element so named (null, the parameter type's default, where there is none).
        var named = context.Source.FindName(parameter) ?? (context.View as FrameworkElement)?.FindName(parameter);
        return named switch
        {
            TextBox box => box.Text,
            TextBlock block => block.Text,
            PasswordBox password => password.Password,
            ToggleButton toggle => toggle.IsChecked,
            Selector selector => selector.SelectedItem,
            RangeBase range => range.Value,
            FrameworkElement element => element.DataContext,
            _ => null,
        };
    }

    private static object Coerce(object value, Type type)
    {
        if (value == null || type.IsInstanceOfType(value))
            return value;
        var converter = TypeDescriptor.GetConverter(type);
        if (converter.CanConvertFrom(value.GetType()))
            return converter.ConvertFrom(null, System.Globalization.CultureInfo.InvariantCulture, value);
        return value;
    }
}

internal enum MessageParameterKind { Special, Literal, Element }

/// <summary>
/// What a parameter of an action names: a special value ($eventArgs, $dataContext, $source, $view,
/// $executionContext, $this), a literal (text in single quotes, or a number), else the value of the
/// element of the view so named. Needs no WPF.
/// </summary>
internal static class MessageParameter
{
    private static readonly string[] Specials = ["$eventargs", "$datacontext", "$source", "$view", "$executioncontext", "$this"];

    public static bool IsSpecial(string parameter) => Specials.Contains(parameter.ToLowerInvariant());

    public static MessageParameterKind Kind(string parameter)
    {
        if (IsSpecial(parameter))
            return MessageParameterKind.Special;
        if (parameter.Length >= 2 && parameter.StartsWith('\'') && parameter.EndsWith('\'')
            || double.TryParse(parameter, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out _))
            return MessageParameterKind.Literal;
        return MessageParameterKind.Element;
    }

    /// <summary>A literal's text, without its quotes; the parameter's type converter reads a number from it.</summary>
    public static string LiteralText(string parameter) => parameter.StartsWith('\'') ? parameter.Substring(1, parameter.Length - 2) : parameter;
}
