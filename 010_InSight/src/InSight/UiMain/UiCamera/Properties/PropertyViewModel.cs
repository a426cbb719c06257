/*
 * Base view model for one camera property row, adding view logic to PropertyModel. Subclasses
 * convert between text and PropertyValue through TextToValue and ValueToText. PropertyValueAsText
 * uses them, so committed text is written to the camera and invalid text brings back the camera's
 * value. TextBox event handlers check input through IsTextBoxTextValid, recolouring the text or
 * rejecting keystrokes, and push the binding on Enter. IsVisible combines the filter flag, the
 * spec's user level compared against BrowserUserLevel, and the enabled state.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using Caliburn.Micro;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.KeyboardManager;
using P1.CameraSdk;
using P1Infrastructure.Logging;

namespace InSight.UiMain.UiCamera.Properties
{
    using Camera = P1.CameraSdk.Camera;
   internal abstract class PropertyViewModel : PropertyModel
   {
      protected IWindowManager              _windowManager;
      protected IPreviewKeyboardHandler     _keyboardHandler;

      protected Brush                       _textColorNormal=null;   // is initialized with first color used, from xaml !!!
      protected Brush                       _textColorError = new SolidColorBrush(Colors.Red);

      bool                                  _visibleIfDisabled  = true;
      /// <summary>
      /// Highest spec user level that is shown; IsAccessible compares against it.
      /// </summary>
      PropertyUserLevel                     _BrowserUserLevel   = PropertyUserLevel.Process;
      bool                                  _isVisibleFromFilter      = true;

      /// <summary>
      /// readProperty is passed on; the base default keeps the info button shown.
      /// </summary>
      protected PropertyViewModel(
         IPreviewKeyboardHandler keyboardHandler,
         IWindowManager          windowManager,
         Camera                  camera,
         uint                    propertyId,
         string                  name,
         bool                    readProperty = true) :
         base(camera, propertyId, name, readProperty)
      {
         _windowManager     = windowManager;
         _keyboardHandler  = keyboardHandler;
      }

      /// <summary>
      /// Keeps the displayed text in step with each read or write of the spec.
      /// </summary>
      protected override void SpecificationIsUpdated(bool isSpecificationValid)
      {
         NotifyOfPropertyChange(()  => PropertyValueAsText);
      }

      public void InfoButton()
      {
         Logger.LogInformation("Info");

         if (_isSpecificationValid)
         {
            // A new info window is built from the cached spec; nothing opens while no valid spec
            // has been read.
            OpenWindowWithModel(new PropertyInfoViewModel(_keyboardHandler, _propertySpecification));
         }
      }

      protected void OpenWindowWithModel(Screen viewModel)
      {
         if (viewModel == null)
         {
            return;
         }
         
         // An inactive model is shown as a new non-modal window; for an active one, its existing
         // window is brought to the front instead.
         if (!viewModel.IsActive)
         {
            _windowManager.ShowWindowAsync(viewModel);
            return;
         }

         Window view = viewModel.GetView(null) as Window;
         if (view != null)
         {
            view.Activate();
         }

         // Reached only for a model that was already active.
         Logger.LogInformation("OpenWindow: {0}", viewModel.ToString());
      }

      public void TextBoxEnterUpdate(ActionExecutionContext context)
      {
         KeyEventArgs e = context.EventArgs as KeyEventArgs;
         TextBox      t = context.Source  as TextBox;

         if (t == null)
         {
            return; // filter wrong callbacks
         }

         // Enter pushes the current text through the binding to its source at once; other keys
         // leave the binding alone.
         if (e.Key == Key.Enter)
         {
            DependencyProperty bP               = TextBox.TextProperty;
            BindingExpression  bindingExpression = BindingOperations.GetBindingExpression(t, bP);
            if (bindingExpression != null)
            {
               bindingExpression.UpdateSource();
            }
         }
      }

      public virtual void TextBoxValidationColor(ActionExecutionContext context)
      {
         TextBox t = context.Source as TextBox;

         if (t == null)
         {
            return; // filter wrong callbacks
         }

         if (_textColorNormal == null)
         {
            _textColorNormal = t.Foreground;
         }   

         // The whole current text is checked without a message, so this can run on every change.
         if (IsTextBoxTextValid(t.Text,TextBoxValidationAction.Color, false))
         {
            t.Foreground = _textColorNormal;
         }
         else
         {
            t.Foreground = _textColorError;
         }
      }
      
      public virtual void TextBoxValidationReject(ActionExecutionContext context)
      {
         TextBox t = context.Source as TextBox;

         if (t == null)
         {
            return; // filter wrong callbacks
         }

         TextCompositionEventArgs e = context.EventArgs as TextCompositionEventArgs;
         if (e == null)
         {
            return;
         }

         string inserted;
         if (t.SelectionLength == 0 && t.CaretIndex == t.Text.Length)
         {
            // end of the current text is a typical case -> no substring function when inserting at the end
            inserted = t.Text + e.Text;
         }
         else
         {
            // Builds the text as it would read after the keystroke, replacing any selection: "abc"
            // with selection start 1, length 1 and typed "X" gives "aXc".
            inserted = t.Text.Substring(0, t.SelectionStart) + e.Text + t.Text.Substring(t.SelectionStart + t.SelectionLength);
         }

         // Marking the event as handled drops the typed character when the resulting text would be
         // invalid.
         e.Handled = !IsTextBoxTextValid(inserted, TextBoxValidationAction.Reject, false);
      }

      abstract protected PropertyValue TextToValue(string text);
      abstract protected string        ValueToText(PropertyValue value);

      /// <summary>
      /// The default accepts any text; subclasses narrow it.
      /// </summary>
      virtual public bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage=false)
      {
         return true;
      }

      // --- View Logic ---

      public bool IsVisibleFromFilter
      {
         get => _isVisibleFromFilter;
         set
         {
            if (value)
            {
               Logger.LogInformation(PropertyName + " visible");
            }
            _isVisibleFromFilter = value;
            NotifyOfPropertyChange(()=>IsVisible);
         }
      }

      public Visibility IsVisible
      {
         get
         {
            // Visible only when the filter allows it, the user level permits it, and the property
            // is enabled or VisibleIfDisabled is set; for example, a disabled property with
            // VisibleIfDisabled false is collapsed.
            if (_isVisibleFromFilter && IsAccessible)
            {
               if (IsEnabled || VisibleIfDisabled)
               {
                  return Visibility.Visible;
               }
            }
                                      
            return Visibility.Collapsed;  // Collapsed as Hidden does not allow control anymore.     
         }
      }
      public bool IsAccessible
      {
         get
         {
            if (!_isSpecificationValid)
            {
               return false;
            }

            // Lower or equal levels pass, so with the default Process limit, any spec whose level
            // is Process or lower is accessible.
            if (_propertySpecification.UserLevel <= _BrowserUserLevel)
            {
               return true;
            }

            return false;
         }
      }

      public PropertyUserLevel BrowserUserLevel
      {
         get  => _BrowserUserLevel;
         set
         {
            _BrowserUserLevel = value;
            NotifyOfPropertyChange(()=>IsVisible);
         }
      }

      public bool VisibleIfDisabled
      {
         get => _visibleIfDisabled;
         set
         {
             _visibleIfDisabled = value;
             NotifyOfPropertyChange(() => IsVisible);
         }
      }

      public string PropertyValueAsText
      {
         get
         {
            if (_isSpecificationValid)
            {
               return ValueToText(_propertySpecification.Value);
            }
            else 
            {
               return "";
            }
         }
         set
         {
            // While no valid spec exists, edits are silently dropped.
            if (_isSpecificationValid)
            {
               // A null conversion result marks invalid text; the re-read raises
               // PropertyValueAsText again, so the box shows the camera's value.
               PropertyValue write = TextToValue(value);
               if (write != null)
               {
                  // The result is ignored, because a failed write already re-reads the spec
                  // itself.
                  WriteProperty(write);
                  Logger.LogInformation("Value changed to " + value);
               }
               else
               {
                  ReadProperty();  // restore text
               }
            }
         }
      }
   }
}
