' Declares wrappers for command bars and their controls, using Office core enums for control
' types. A bar holds an ICommandBarControls collection. Buttons and popups both extend
' ICommandBarControl, and a popup holds its own controls, so menus can nest. Each interface here
' redeclares Clone with its own return type, so callers can copy a wrapper without casting.
Imports Microsoft.Office.Core

''' <summary>
''' Listing IDisposable beside IExcelObject adds no members, because IExcelObject already inherits
''' it.
''' </summary>
Public Interface ICommandBar
    Inherits IExcelObject, IDisposable

    Function Clone() As ICommandBar

    ReadOnly Property Controls() As ICommandBarControls
    Property Enabled() As Boolean
    ''' <summary>
    ''' All of FindControl's arguments are optional: type defaults to a button, id to -1, tag to
    ''' Nothing, and both visible and recursive to False.
    ''' </summary>
    Function FindControl(Optional ByVal type As MsoControlType = MsoControlType.msoControlButton, Optional ByVal id As Integer = -1, Optional ByVal tag As String = Nothing, Optional ByVal visible As Boolean = False, Optional ByVal recursive As Boolean = False) As ICommandBarControl

    ReadOnly Property Index() As Integer
    Property Left() As Integer
    Property Name() As String
    Property Top() As Integer
    Property Width() As Integer


End Interface


Public Interface ICommandBarButton
    Inherits ICommandBarControl

    Function Clone() As ICommandBarButton

    Property FaceId() As Integer


End Interface


Public Interface ICommandBarControl
    Inherits IExcelObject

    Function Clone() As ICommandBarControl

    Property BeginGroup() As Boolean
    Property Caption() As String
    ''' <summary>
    ''' temporary is an Object that defaults to Nothing, so an implementation can tell an omitted
    ''' value from an explicit False.
    ''' </summary>
    Sub Delete(Optional ByVal temporary As Object = Nothing)
    Property DescriptionText() As String
    Property Enabled() As Boolean
    Sub Execute()

    ReadOnly Property Id() As Integer

    Property OnAction() As String
    Property Parameter() As String
    Property Tag() As String
    Property TooltipText() As String

    ReadOnly Property Type() As MsoControlType

    Property Visible() As Boolean


End Interface


Public Interface ICommandBarControls
    Inherits IExcelObject, IEnumerable(Of ICommandBarControl)

    Function Clone() As ICommandBarControls

    ''' <summary>
    ''' Here temporary is a Boolean that defaults to False, unlike Delete's Object argument, so an
    ''' omitted value and an explicit False look the same.
    ''' </summary>
    Function Add(Optional ByVal type As MsoControlType = MsoControlType.msoControlButton, Optional ByVal id As Integer = -1, Optional ByVal parameter As Object = Nothing, Optional ByVal before As Object = Nothing, Optional ByVal temporary As Boolean = False) As ICommandBarControl

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As ICommandBarControl
    Default ReadOnly Property Item(ByVal name As String) As ICommandBarControl


End Interface


Public Interface ICommandBarPopup
    Inherits ICommandBarControl

    Function Clone() As ICommandBarPopup

    ReadOnly Property Controls() As ICommandBarControls


End Interface


''' <summary>
''' Bars are reached by index or by name, and ActionControl returns a single ICommandBarControl
''' rather than a bar.
''' </summary>
Public Interface ICommandBars
    Inherits IExcelObject, IEnumerable(Of ICommandBar), IDisposable

    Function Clone() As ICommandBars

    ReadOnly Property ActionControl() As ICommandBarControl

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As ICommandBar
    Default ReadOnly Property Item(ByVal name As String) As ICommandBar


End Interface
