/*
 * Edits a camera property as free text: the value is shown with its ToString and written back as a
 * string value, provided the text is at most 255 characters. Longer text is rejected in two
 * places. While typing, the base class validation hooks catch it; on commit, TextToValue returns
 * null and the base setter re-reads the camera value instead of writing.
 */
using P1.CameraSdk;
using P1WindowsFoundation.KeyboardManager;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiCommon;
using Caliburn.Micro;

namespace InSight.UiMain.UiCamera.Properties
{
    using Camera = P1.CameraSdk.Camera;
   internal class PropertyTextViewModel : PropertyViewModel
   {
      public PropertyTextViewModel(
         IPreviewKeyboardHandler keyboardHandler, 
         IWindowManager          windowManager,
         Camera                  camera, 
         uint                    propertyId,
         string                  name      = null) :
         base(keyboardHandler, windowManager, camera, propertyId, name)
      {}

      protected override void SpecificationIsUpdated(bool isSpecificationValid)
      {
         NotifyOfPropertyChange(()  => PropertyValueAsText);
      }

      protected override PropertyValue TextToValue(string text)
      {
         if (IsValueAsTextValid(text))
         {
            return new PropertyValue(PropertyType.String) {StringValue = text};
         }

         return null;
      }

      protected override string ValueToText(PropertyValue value)
      {
         // Falls back to a placeholder when the value's ToString gives null.
         return value.ToString() ?? "** No property information **";
      }

      protected bool IsValueAsTextValid(string text)
      {
         // Length limit: 255 characters pass, 256 fail.
         if (text.Length > 255)
         {
            return false;
         }

         return true;
      }

      public override bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
      {
         if (IsValueAsTextValid(text))
         {
            return true;
         }

         if (showMessage)
         {
             // Braces are doubled because ShowUserMessage runs the message through string.Format;
             // "{x}" becomes "{{x}}" and is displayed as "{x}".
             ShowUserMessage("Property Value", "Illegal value format " + text.Replace("{", "{{").Replace("}", "}}") + " -> too long");
         }
         else
         {
            Logger.LogInformation("Illegal value format " + text + " -> too long");
         }

         return false;
      }
   }
}
