/*
 * Shows a property whose value type has no dedicated editor, reusing the text editor for display
 * while refusing every edit.
 */
using InSight.Definitions;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiCommon;
using Caliburn.Micro;
using P1.CameraSdk;

namespace InSight.UiMain.UiCamera.Properties
{
    using Camera = P1.CameraSdk.Camera;
   internal class PropertyUnsupportedViewModel : PropertyTextViewModel
   {
      public PropertyUnsupportedViewModel(
         IPreviewKeyboardHandler keyboardHandler, 
         IWindowManager          windowManager,
         Camera                  camera, 
         uint                    propertyId) :
         base(keyboardHandler, windowManager, camera, propertyId)
      {}

      public override bool IsTextBoxTextValid(string text, TextBoxValidationAction validationType, bool showMessage = false)
      {
         // Each validation call, whether for colouring or for key rejection, shows a popup naming
         // the value type and returns false. As a result, typed keys are dropped and the text is
         // drawn in the error colour.
         PopupMessage.Show(MessageNumber.NoMessageNumber, "Property Value", "The property type " + _propertySpecification.Value.Type.ToString() + " is not supported for write", null, false);
         return false;             
      }
   }
}
