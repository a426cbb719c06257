/*
 * Adds Caliburn.Micro view awareness to a settings entry. The framework hands over the view
 * through AttachView, and that view is kept so that subclasses can reach its resources and so that
 * Height can report its rendered size. T is restricted to UserControl types.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Caliburn.Micro;

namespace InSight.UiSettings
{   
    internal class SettingsItemBase<T> : Settings2Item, IViewAware where T : UserControl
    {
        protected FrameworkElement _view;

        public SettingsItemBase()
        {
        }

        /// <inheritDoc />
        public void AttachView(object view, object context = null)
        {
            // The cast throws if the view is not a FrameworkElement, and a later attach replaces
            // the earlier view.
            _view = (FrameworkElement)view;
            // The subclass hook runs before ViewAttached is raised, so listeners see an entry that
            // has already finished its own setup, and the event is raised with null arguments.
            OnViewAttached();
            ViewAttached?.Invoke(this, null);
        }
        
        /// <inheritDoc />
        public object GetView(object context = null)
        {
            return _view;
        }

        /// <inheritDoc />
        public event EventHandler<ViewAttachedEventArgs> ViewAttached;

        /// <summary>
        /// Controls the reaction to attaching view
        /// </summary>
        protected virtual void OnViewAttached()
        {
        }

        /// <summary>
        /// Height is 0 until a view is attached and then follows the view's current ActualHeight.
        /// </summary>
        public override double Height { get { if (_view == null) return 0; return _view.ActualHeight; } }
    }
}
