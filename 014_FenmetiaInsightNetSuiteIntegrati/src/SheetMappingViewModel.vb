' Holds the editable list of sheet mappings for one worksheet and the mapping types that may be
' added to it. AllMappingTypes is split into root types, whose ParentName is blank, and child
' types, which are all the others matched by name. AddSheetMapping gives a new mapping the
' selected mapping's Id, or creates a plain mapping when nothing is selected. Because
' SheetMappings sits in a BindingList, adds and removes notify bound lists. CanAddChildMapping is
' announced by hand after each add or delete.
Option Explicit On

Imports System.ComponentModel

Public Class SheetMappingViewModel
    Inherits BaseViewModel
    Implements ISheetMappingViewModel

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal sheetName As String)
        _SheetName = sheetName
    End Sub

    Private _entityMappings As IList(Of SheetMapping)
    Private _selectedSheetMapping As SheetMapping
    Private _selectionAddress As String
    Private _errors As IEnumerable(Of MappingError)

    Public Property AllMappingTypes As IEnumerable(Of MappingType) Implements ISheetMappingViewModel.AllMappingTypes
    Public ReadOnly Property ChildMappingTypes As IEnumerable(Of MappingType) Implements ISheetMappingViewModel.ChildMappingTypes
        Get
            ' A type is a child when no root type has the same name, so a name shared with a root
            ' type counts as root. For example, Account (no parent) and Department (parent
            ' Account) give the child list Department. It is recomputed on each read, and
            ' AllMappingTypes must be set first.
            Return AllMappingTypes _
            .Where(Function(mt) RootMappingTypes.Select(Function(rmt) rmt.Name).Contains(mt.Name) = False) _
            .ToList
        End Get
    End Property
    Public ReadOnly Property CanAddChildMapping As Boolean Implements ISheetMappingViewModel.CanAddChildMapping
        Get
            ' True once at least one mapping exists. SheetMappings must be assigned before this is
            ' read, since its backing field starts as Nothing.
            Return SheetMappings.Count > 0
        End Get
    End Property
    Public ReadOnly Property RootMappingTypes As IEnumerable(Of MappingType) Implements ISheetMappingViewModel.RootMappingTypes
        Get
            Return AllMappingTypes.Where(Function(et) String.IsNullOrWhiteSpace(et.ParentName)).ToList
        End Get
    End Property
    Public Property SelectedSheetMapping As SheetMapping Implements ISheetMappingViewModel.SelectedSheetMapping
        Get
            Return _selectedSheetMapping
        End Get
        Set(ByVal value As SheetMapping)
            _selectedSheetMapping = value
            OnPropertyChanged("SelectedSheetMapping")
            ' The child type list is announced again as well, so bound controls read it anew
            ' whenever the selection moves.
            OnPropertyChanged("ChildMappingTypes")
        End Set
    End Property
    Public Property SelectionAddress As String Implements ISheetMappingViewModel.SelectionAddress
        Get
            Return _selectionAddress
        End Get
        Set(ByVal value As String)
            _selectionAddress = value
            OnPropertyChanged("SelectionAddress")
        End Set
    End Property
    Public Property SheetMappings As IList(Of SheetMapping) Implements ISheetMappingViewModel.SheetMappings
        Get
            Return _entityMappings
        End Get
        Set(ByVal value As IList(Of SheetMapping))
            ' BindingList wraps the given list rather than copying it, so adds and removes also
            ' reach the caller's list, and bound controls get ListChanged events. The value must
            ' not be Nothing.
            _entityMappings = New BindingList(Of SheetMapping)(value)
            OnPropertyChanged("SheetMappings")
        End Set
    End Property
    Public ReadOnly Property SheetName As String Implements ISheetMappingViewModel.SheetName

    Public Property Errors As IEnumerable(Of MappingError) Implements ISheetMappingViewModel.Errors
        Get
            Return _errors
        End Get
        Set(value As IEnumerable(Of MappingError))
            _errors = value
            OnPropertyChanged("Errors")
        End Set
    End Property

    Public Sub AddSheetMapping(ByVal mappingType As MappingType) Implements ISheetMappingViewModel.AddSheetMapping
        Dim sheetMapping As SheetMapping
        ' The selected mapping at call time decides how the new one is built. For example, with
        ' the mapping of Id 5 selected, the new mapping is created with 5.
        If SelectedSheetMapping IsNot Nothing Then
            sheetMapping = New SheetMapping(mappingType, SelectedSheetMapping.Id)
        Else
            sheetMapping = New SheetMapping(mappingType)
        End If


        ' The BindingList raises its own list change, but CanAddChildMapping is derived from the
        ' count, so it is raised here.
        SheetMappings.Add(sheetMapping)
        OnPropertyChanged("CanAddChildMapping")
    End Sub

    Public Sub DeleteSheetMapping(ByVal sm As SheetMapping) Implements ISheetMappingViewModel.DeleteSheetMapping
        ' Removing a mapping that is not in the list leaves the list unchanged.
        SheetMappings.Remove(sm)
        OnPropertyChanged("CanAddChildMapping")
    End Sub

End Class
