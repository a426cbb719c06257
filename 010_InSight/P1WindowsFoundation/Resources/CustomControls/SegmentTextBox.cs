/*
 * A wrap panel draws one child per ISegment in ItemsSource: a borderless TextBox for free text, or
 * a focusable bordered block for a token. Edits in a TextBox bubble up as ItemTextChanged, with
 * each change's offset, removed length and inserted text. Focus on any child raises
 * ActiveItemChanged and writes ActiveIndex back. The control fills two dependency properties
 * itself, giving the model a caret reader and a redraw action. Collection changes rebuild all
 * children on the dispatcher.
 */
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using P1WindowsFoundation.FileNameBuilder.Segments;

namespace P1WindowsFoundation.Resources.CustomControls;

/// <summary>
/// Holds the edits of one TextChanged of a single item.
/// </summary>
public class ItemTextChangedRoutedEventArgs : RoutedEventArgs
{
    public ItemTextChangedRoutedEventArgs(RoutedEvent routedEvent, IReadOnlyList<ItemTextChange> changes) : base(routedEvent)
    {
        Changes = changes;
    }

    public IReadOnlyList<ItemTextChange> Changes { get; }
}

public class ActiveItemChangedRoutedEventArgs : RoutedEventArgs
{
    public ActiveItemChangedRoutedEventArgs(RoutedEvent routedEvent, int activeIndex) : base(routedEvent)
    {
        ActiveIndex = activeIndex;
    }

    public int ActiveIndex { get; }

    /// <summary>Set by the handler: true selects the whole item (a token block), false keeps a caret.</summary>
    public bool SelectBlock { get; set; }
}

/// <summary>
/// A line of name blocks: free text as editable text and tokens as blocks. It reports text edits
/// (<see cref="ItemTextChangedEvent"/>) and the item that gets the caret
/// (<see cref="ActiveItemChangedEvent"/>), and hands its model a way to read an item's caret
/// (<see cref="GetItemCaretIndexFunc"/>) and to redraw (<see cref="GenerateTextAction"/>).
/// </summary>
public class SegmentTextBox : WrapPanel
{
    /// <summary>
    /// The event bubbles, so an ancestor of the panel can handle it.
    /// </summary>
    public static readonly RoutedEvent ItemTextChangedEvent = EventManager.RegisterRoutedEvent(
        "ItemTextChanged", RoutingStrategy.Bubble, typeof(EventHandler<ItemTextChangedRoutedEventArgs>), typeof(SegmentTextBox));

    public static readonly RoutedEvent ActiveItemChangedEvent = EventManager.RegisterRoutedEvent(
        "ActiveItemChanged", RoutingStrategy.Bubble, typeof(EventHandler<ActiveItemChangedRoutedEventArgs>), typeof(SegmentTextBox));

    public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(
        nameof(ItemsSource), typeof(IList), typeof(SegmentTextBox), new PropertyMetadata(null, (d, e) => ((SegmentTextBox)d).OnItemsSourceChanged(e)));

    /// <summary>
    /// The property binds two-way by default. A new value moves focus to that child through
    /// FocusItem.
    /// </summary>
    public static readonly DependencyProperty ActiveIndexProperty = DependencyProperty.Register(
        nameof(ActiveIndex), typeof(int), typeof(SegmentTextBox), new FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((SegmentTextBox)d).FocusItem((int)e.NewValue)));

    public static readonly DependencyProperty GetItemCaretIndexFuncProperty = DependencyProperty.Register(
        nameof(GetItemCaretIndexFunc), typeof(Func<int, int>), typeof(SegmentTextBox), new PropertyMetadata(null));

    public static readonly DependencyProperty GenerateTextActionProperty = DependencyProperty.Register(
        nameof(GenerateTextAction), typeof(Action), typeof(SegmentTextBox), new PropertyMetadata(null));

    /// <summary>
    /// This flag is true while Rebuild replaces the children. TextChanged handlers and FocusItem do
    /// nothing while it is set.
    /// </summary>
    private bool _rebuilding;

    public SegmentTextBox()
    {
        // The panel itself never takes focus; only its children do.
        Focusable = false;
        // The model reads carets and asks for redraws through these; set again once loaded, so
        // that bindings to the model (OneWayToSource) hand them on.
        HandOn();
        Loaded += (_, _) => HandOn();
    }

    private void HandOn()
    {
        // SetCurrentValue keeps any binding on the property, whereas SetValue would replace it.
        SetCurrentValue(GetItemCaretIndexFuncProperty, new Func<int, int>(CaretIndexOf));
        SetCurrentValue(GenerateTextActionProperty, new Action(Rebuild));
    }

    public event EventHandler<ItemTextChangedRoutedEventArgs> ItemTextChanged
    {
        add => AddHandler(ItemTextChangedEvent, value);
        remove => RemoveHandler(ItemTextChangedEvent, value);
    }

    public event EventHandler<ActiveItemChangedRoutedEventArgs> ActiveItemChanged
    {
        add => AddHandler(ActiveItemChangedEvent, value);
        remove => RemoveHandler(ActiveItemChangedEvent, value);
    }

    public IList ItemsSource { get => (IList)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }

    public int ActiveIndex { get => (int)GetValue(ActiveIndexProperty); set => SetValue(ActiveIndexProperty, value); }

    public Func<int, int> GetItemCaretIndexFunc { get => (Func<int, int>)GetValue(GetItemCaretIndexFuncProperty); set => SetValue(GetItemCaretIndexFuncProperty, value); }

    public Action GenerateTextAction { get => (Action)GetValue(GenerateTextActionProperty); set => SetValue(GenerateTextActionProperty, value); }

    /// <summary>
    /// The panel unsubscribes from the old list, so a replaced list no longer triggers rebuilds. A
    /// list without change notification is drawn once.
    /// </summary>
    private void OnItemsSourceChanged(DependencyPropertyChangedEventArgs e)
    {
        if (e.OldValue is INotifyCollectionChanged old)
            old.CollectionChanged -= OnCollectionChanged;
        if (e.NewValue is INotifyCollectionChanged added)
            added.CollectionChanged += OnCollectionChanged;
        Rebuild();
    }

    /// <summary>
    /// The rebuild is deferred until the change and its other handlers are done. Each change queues
    /// one rebuild.
    /// </summary>
    private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => Dispatcher.BeginInvoke(Rebuild);

    /// <summary>
    /// A token block or an out-of-range index gives 0.
    /// </summary>
    private int CaretIndexOf(int index) =>
        index >= 0 && index < Children.Count && Children[index] is TextBox box ? box.CaretIndex : 0;

    /// <summary>Redraws the items from the list.</summary>
    public void Rebuild()
    {
        _rebuilding = true;
        try
        {
            // All children are dropped, together with their handlers. Focus is restored afterwards
            // through FocusItem.
            Children.Clear();
            if (ItemsSource == null)
                return;
            var index = 0;
            // Items that are not ISegment are skipped and not counted. This means positions follow
            // only the ISegment items.
            foreach (var item in ItemsSource.OfType<ISegment>())
            {
                // The position is copied per item, so each lambda keeps its own index.
                var position = index++;
                // The direct type check covers FreeTextSegment<object>. IsFreeText catches any
                // other closed FreeTextSegment type.
                if (item is FreeTextSegment<object> || IsFreeText(item))
                {
                    var box = new TextBox { Text = item.DisplayName ?? "", MinWidth = 4, BorderThickness = new Thickness(0), Background = Brushes.Transparent, VerticalAlignment = VerticalAlignment.Center };
                    box.TextChanged += (_, e) =>
                    {
                        if (_rebuilding)
                            return;
                        // Offset and AddedLength refer to the new text, so the inserted text is
                        // read from box.Text. For example, typing X over the b of "abc" gives
                        // offset 1, removed 1 and added "X".
                        var changes = e.Changes.Select(c => new ItemTextChange(position, c.Offset, c.RemovedLength, box.Text.Substring(c.Offset, c.AddedLength))).ToList();
                        RaiseEvent(new ItemTextChangedRoutedEventArgs(ItemTextChangedEvent, changes));
                    };
                    box.GotKeyboardFocus += (_, _) => Activate(position, box);
                    Children.Add(box);
                }
                else
                {
                    var block = new Border
                    {
                        Child = new TextBlock { Text = item.DisplayName ?? "", Margin = new Thickness(4, 1, 4, 1) },
                        BorderThickness = new Thickness(1),
                        CornerRadius = new CornerRadius(3),
                        Margin = new Thickness(1),
                        Focusable = true,
                        ToolTip = string.IsNullOrEmpty(item.ToolTip) ? null : item.ToolTip,
                    };
                    // The brush is looked up as a resource reference and follows changes to
                    // UiBorderBrush.
                    block.SetResourceReference(Border.BorderBrushProperty, "UiBorderBrush");
                    // A click alone does not focus a Border, so the handler focuses it.
                    block.MouseLeftButtonDown += (_, _) => block.Focus();
                    block.GotKeyboardFocus += (_, _) => Activate(position, null);
                    Children.Add(block);
                }
            }
        }
        finally
        {
            _rebuilding = false;
        }
        // This call sits after the finally block because FocusItem does nothing while _rebuilding
        // is set.
        FocusItem(ActiveIndex);
    }

    private static bool IsFreeText(ISegment item)
    {
        // The loop walks the base types, so subclasses of FreeTextSegment of any type argument
        // also count as free text.
        for (var type = item.GetType(); type != null; type = type.BaseType)
        {
            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(FreeTextSegment<>))
                return true;
        }
        return false;
    }

    private void Activate(int index, TextBox box)
    {
        // The event is raised before SelectBlock is read, so handlers can set it. The FocusItem
        // callback then finds the child already focused.
        var args = new ActiveItemChangedRoutedEventArgs(ActiveItemChangedEvent, index);
        RaiseEvent(args);
        SetCurrentValue(ActiveIndexProperty, index);
        if (box != null && args.SelectBlock)
            box.SelectAll();
    }

    private void FocusItem(int index)
    {
        // Focus moves only while it is already inside the panel, so a model-set ActiveIndex never
        // pulls focus in from elsewhere.
        if (_rebuilding || index < 0 || index >= Children.Count || !IsKeyboardFocusWithin)
            return;
        if (!Children[index].IsKeyboardFocusWithin)
            Children[index].Focus();
    }
}
