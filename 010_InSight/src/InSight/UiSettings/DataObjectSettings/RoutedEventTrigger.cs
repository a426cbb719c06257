/*
 * Fires a behaviors trigger's actions when a chosen routed event reaches a framework element. On
 * attach it registers a handler on that element, and the handler passes every raised event on to
 * the base trigger.
 */
using Microsoft.Xaml.Behaviors;
using System;
using System.Windows;

namespace InSight.UiSettings.DataObjectSettings;

public class RoutedEventTrigger : EventTriggerBase<DependencyObject>
{
  private RoutedEvent _routedEvent;
  public RoutedEvent RoutedEvent { get => _routedEvent; set => _routedEvent = value; }
  public RoutedEventTrigger() { }

  protected override void OnAttached()
  {
    Behavior behavior = AssociatedObject as Behavior;
    FrameworkElement frameworkElement = AssociatedObject as FrameworkElement;
    // When the trigger is attached through a behavior, the behavior's own element becomes the
    // target instead.
    if (behavior != null)
      frameworkElement = behavior.AssociatedObject as FrameworkElement;
    if (frameworkElement == null)
      throw new ArgumentException("Routed Event trigger can only be associated to framework elements");
    // With no RoutedEvent set, no handler is added and the trigger never fires.
    if (RoutedEvent != null)
      frameworkElement.AddHandler(RoutedEvent, new RoutedEventHandler(OnRoutedEvent));
  }

  private void OnRoutedEvent(object sender, RoutedEventArgs args) { base.OnEvent(args); }

  protected override string GetEventName() { return RoutedEvent.Name; }
}
