Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
''' <summary>
''' A class used to load and transfer the list of override user values and XDIF options
''' between a command object and the relevant argument dialog
''' </summary>
''' <remarks></remarks>
Public Class ArgumentsDialogValues
    Private _objectType As XDIFObjectType
    Private _xdifObject As XDIFObjectBase
    'return object for select cols form
    Private _insightStudioMode As Boolean
    Public ReadOnly Property SelectItems As SelectItemCollection
    'end return object
    'return object for sort cols form
    Public ReadOnly Property SortItems As SortItemCollection
    'end return object
    ''' <summary>
    ''' The list of available user values
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FilterItems As FilterItemCollection

    ''' <summary>
    ''' A list of override user values
    ''' </summary>
    ''' <remarks>This is loaded from a workbook</remarks>
    Public Property UserValues As IList(Of String)

    Private _options As ArgumentsDialogOptions
    ''' <summary>
    ''' A list of override options
    ''' </summary>
    ''' <remarks>This is loaded from a workbook</remarks>
    Public ReadOnly Property Options() As ArgumentsDialogOptions
        Get
            If _options Is Nothing Then
                ' Built on first access from the constructor values, so later changes cannot
                ' affect an existing Options object.
                _options = New ArgumentsDialogOptions(_objectType, _xdifObject, _insightStudioMode)
            End If
            Return _options
        End Get
    End Property

    Public Sub New(ByVal objectType As XDIFObjectType, ByVal xdifObject As XDIFObjectBase)
        Me.New(objectType, xdifObject, False)
    End Sub
    Public Sub New(ByVal xdifObject As XDIFObjectBase)
        ' The object type is passed as 0 here. Which branch LoadFromWorkBook takes then depends on
        ' the enum member with that value.
        Me.New(0, xdifObject, False)
    End Sub
    Public Sub New(ByVal insightStudioMode As Boolean)
        Me.New(0, Nothing, insightStudioMode)
    End Sub
    Public Sub New(ByVal objectType As XDIFObjectType, ByVal xdifObject As XDIFObjectBase, ByVal insightStudioMode As Boolean)
        _objectType = objectType
        _insightStudioMode = insightStudioMode
        _xdifObject = xdifObject
    End Sub

    ''' <summary>
    ''' Sets the columns, sort and filter of the dialog's query (from a saved list, or from the
    ''' object's definition).
    ''' </summary>
    Public Sub SetQueryItems(selectItems As SelectItemCollection, sortItems As SortItemCollection, filterItems As FilterItemCollection)
        _SelectItems = selectItems
        _SortItems = sortItems
        Me.FilterItems = filterItems
    End Sub

    Public Sub LoadFromWorkBook(nameManager As NameManager)
        Dim ignorePrefix As Boolean
        Select Case _objectType
            Case XDIFObjectType.DataSource, XDIFObjectType.Reference
                ' The prefix is ignored only for data sources and references whose column hash
                ' code is -1. Every other case keeps it.
                If nameManager.GetColumnHashCode = -1 Then ignorePrefix = True
            Case Else
        End Select
        ' Replaces any earlier UserValues on each load. Options is created here if it does not
        ' exist yet.
        UserValues = nameManager.GetUnresolvedUserValues(ignorePrefix)
        Options.LoadFromWorkbook(nameManager)
    End Sub
End Class

End Namespace
