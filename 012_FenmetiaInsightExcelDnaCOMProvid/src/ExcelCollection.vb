' Wraps Excel's late-bound COM window, workbook, worksheet and connection objects behind the typed
' interfaces, so callers never touch the raw COM objects. Each member forwards to the same-named
' member of COMObject on every call, so values are read live from Excel and nothing is cached. The
' collection classes move between zero-based indexes and Excel's one-based collections, and they
' wrap every returned COM object through GetChildObject as a Window, Workbook, Worksheet, Range or
' Worksheets. Enumeration goes through IndexEnumerator, which receives the collection itself and
' so walks the same Count and Item members the collection exposes.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.ComponentModel

''' <summary>
''' Wraps a COM collection of windows; the second constructor also takes the parent ExcelObject.
''' </summary>
Public Class Windows
    Inherits ExcelObject
    Implements IWindows, IIndexEnumerable(Of IWindow)


    Public Sub New(ByVal COMWorksheets As Object)
        MyBase.New(COMWorksheets)
    End Sub

    ''' <summary>
    ''' Called when we want to create the Windows object in a workbook
    ''' </summary>
    ''' <param name="COMWorksheets"></param>
    ''' <param name="parent"></param>
    Public Sub New(ByVal COMWorksheets As Object, parent As ExcelObject)
        MyBase.New(COMWorksheets, parent)
    End Sub

    ''' <summary>
    ''' Read from COM on each access, so the count reflects windows opened or closed since this
    ''' wrapper was made.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IWindows.Count, IIndexEnumerable(Of IWindow).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns Item with specified numeric index
    ''' </summary>
    ''' <param name="index">Item order index</param>
    ''' <returns></returns>
    Public ReadOnly Property Item(index As Integer) As IWindow Implements IIndexEnumerable(Of IWindow).Item, IWindows.Item
        Get
            ' Excel collections are one-based, so the zero-based index is shifted: Item(0) reads
            ' COMObject(1), the first window, and Item(Count - 1) reads the last. No range check
            ' is made here, so an out-of-range index is passed to COM as is.
            Return GetChildObject(Of Window)(COMObject(index + 1))
        End Get
    End Property

    Public ReadOnly Property Item(name As String) As IWindow Implements IWindows.Item
        Get
            ' The name goes straight to the COM collection's default member with no check in this
            ' wrapper.
            Return GetChildObject(Of Window)(COMObject(name))
        End Get
    End Property

    ''' <summary>
    ''' Generic enumerator, you can use it explicitly:
    ''' <code>
    ''' Dim enumerator As IEnumerator
    ''' enumerator = CType(collection, IEnumerable).GetEnumerator()
    ''' </code>
    ''' </summary>
    ''' <returns></returns>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        ' The nongeneric path delegates to the generic one, so both kinds of enumeration visit the
        ' same items.
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Generic enumerator
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEnumerator() As IEnumerator(Of IWindow) Implements IEnumerable(Of IWindow).GetEnumerator

        ' IndexEnumerator receives Me as an IIndexEnumerable, so it sees the same Count and
        ' zero-based Item shown above.
        Return New IndexEnumerator(Of IWindow)(Me)
    End Function

End Class


''' <summary>
''' Every property reads or writes the matching COM window member on each access, so a value read
''' here always reflects Excel's current state.
''' </summary>
Public Class Window
    Inherits ExcelObject
    Implements IWindow, INotifyPropertyChanged

    Public Sub New(ByVal COMWindow As Object, parent As ExcelObject)
        MyBase.New(COMWindow, parent)
    End Sub

    Public Sub Activate() Implements IWindow.Activate
        COMObject.Activate()
    End Sub

    Public Property FreezePanes As Boolean Implements IWindow.FreezePanes
        Get
            Return COMObject.FreezePanes
        End Get
        Set(value As Boolean)
            COMObject.FreezePanes = value
        End Set
    End Property

    Public Property DisplayFormulas As Boolean Implements IWindow.DisplayFormulas
        Get
            Return COMObject.DisplayFormulas
        End Get
        Set(value As Boolean)
            COMObject.DisplayFormulas = value
        End Set
    End Property

    Public Property DisplayGridlines As Boolean Implements IWindow.DisplayGridlines
        Get
            Return COMObject.DisplayGridlines
        End Get
        Set(value As Boolean)
            COMObject.DisplayGridlines = value
        End Set
    End Property

    Public Property DisplayHeadings As Boolean Implements IWindow.DisplayHeadings
        Get
            Return COMObject.DisplayHeadings
        End Get
        Set(value As Boolean)
            COMObject.DisplayHeadings = value
        End Set
    End Property

    Public Property Height As Double Implements IWindow.Height
        Get
            Return COMObject.Height
        End Get
        Set(value As Double)
            COMObject.Height = value
        End Set
    End Property

    Public Property Left As Double Implements IWindow.Left
        Get
            Return COMObject.Left
        End Get
        Set(value As Double)
            COMObject.Left = value
        End Set
    End Property

    Public Property OnWindow As String Implements IWindow.OnWindow
        Get
            Return COMObject.OnWindow
        End Get
        Set(value As String)
            COMObject.OnWindow = value
        End Set
    End Property

    Public ReadOnly Property SelectedSheets As IWorksheets Implements IWindow.SelectedSheets
        Get
            ' The selected sheets are wrapped as a Worksheets collection, so members such as
            ' Select, Copy and PrintOut act on that group.
            Return GetChildObject(Of Worksheets)(COMObject.SelectedSheets)
        End Get
    End Property

    Public Property ScrollColumn As Long Implements IWindow.ScrollColumn
        Get
            Return COMObject.ScrollColumn
        End Get
        Set(value As Long)
            COMObject.ScrollColumn = value
        End Set
    End Property

    Public Property ScrollRow As Long Implements IWindow.ScrollRow
        Get
            Return COMObject.ScrollRow
        End Get
        Set(value As Long)
            COMObject.ScrollRow = value
        End Set
    End Property

    Public Property Top As Double Implements IWindow.Top
        Get
            Return COMObject.Top
        End Get
        Set(value As Double)
            COMObject.Top = value
        End Set
    End Property

    Public ReadOnly Property VisibleRange As IRange Implements IWindow.VisibleRange
        Get
            Return GetChildObject(Of Range)(COMObject.VisibleRange)
        End Get
    End Property

    ''' <summary>
    ''' NotifyPropertyChanged raises this event with Me as the sender and the given string as the
    ''' property name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property Width As Double Implements IWindow.Width
        Get
            Return COMObject.Width
        End Get
        Set(value As Double)
            COMObject.Width = value
        End Set
    End Property

    Public Property WindowState As xlWindowState Implements IWindow.WindowState
        Get
            Return COMObject.WindowState
        End Get
        Set(value As xlWindowState)
            COMObject.WindowState = value
        End Set
    End Property

    Public ReadOnly Property Handle As IntPtr Implements IWindow.Handle
        Get
            ' Hwnd is read late-bound, narrowed with CInt and then wrapped in an IntPtr; CInt
            ' throws OverflowException for a value outside the Integer range.
            Return New IntPtr(CInt(COMObject.Hwnd))
        End Get
    End Property

    Public Sub NewWindow() Implements IWindow.NewWindow
        ' Excel opens another window on the same workbook, but this method returns nothing, so
        ' callers reach the new window through a Windows collection.
        COMObject.NewWindow()
    End Sub

End Class

''' <summary>
''' Forwards Delete, Name and Refresh to the COM workbook connection.
''' </summary>
Public Class WorkbookConnection
    Inherits ExcelObject
    Implements IWorkbookConnection

    Public Sub New(ByVal COMWorkbookConnection As Object, parent As ExcelObject)
        MyBase.New(COMWorkbookConnection, parent)
    End Sub

    Public Sub Delete() Implements IWorkbookConnection.Delete
        ' No state in this wrapper is cleared; it still holds the same COM reference afterwards.
        COMObject.Delete
    End Sub

    Public Property Name As String Implements IWorkbookConnection.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    Public Sub Refresh() Implements IWorkbookConnection.Refresh
        COMObject.Refresh
    End Sub
End Class


Public Class Workbooks
    Inherits ExcelObject
    Implements IWorkbooks, IIndexEnumerable(Of IWorkbook)

    ''' <summary>
    ''' MemberwiseClone is a shallow copy, so reference-type fields are shared between the clone and
    ''' this object, not duplicated.
    ''' </summary>
    Public Overloads Function Clone() As IWorkbooks Implements IWorkbooks.Clone
        Return DirectCast(MemberwiseClone(), IWorkbooks)
    End Function

    Public Sub New(ByVal COMWorkbooks As Object)
        MyBase.New(COMWorkbooks)
    End Sub

    Public Sub New(ByVal COMWorkbooks As Object, parent As ExcelObject)
        MyBase.New(COMWorkbooks, parent)
    End Sub

    Public Function Add() As IWorkbook Implements IWorkbooks.Add
        ' Add is called with no arguments, and the workbook it returns is wrapped as a Workbook
        ' child.
        Return GetChildObject(Of Workbook)(COMObject.Add)
    End Function

    Public ReadOnly Property Count As Integer Implements IWorkbooks.Count, IIndexEnumerable(Of IWorkbook).Count
        Get
            Return COMObject.Count
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IWorkbook Implements IIndexEnumerable(Of IWorkbook).Item, IWorkbooks.Item
        Get
            ' Same shift as in Windows: Item(0) reads COMObject(1).
            Return GetChildObject(Of Workbook)(COMObject(index + 1))
        End Get
    End Property

    Public ReadOnly Property Item(name As String) As IWorkbook Implements IWorkbooks.Item
        Get
            Return GetChildObject(Of Workbook)(COMObject(name))
        End Get
    End Property

    Public Function Open(
        fileName As String,
        Optional updateLinks As Object = Nothing,
        Optional [readOnly] As Boolean = False,
        Optional format As Object = Nothing,
        Optional password As String = Nothing,
        Optional writeResPassword As String = Nothing,
        Optional ignoreReadOnlyRecommened As Boolean = False,
        Optional origin As Object = Nothing,
        Optional delimeter As String = Nothing,
        Optional editable As Boolean = False,
        Optional notify As Boolean = False,
        Optional converter As Object = Nothing,
        Optional addToMru As Boolean = False,
        Optional local As Boolean = False,
        Optional corruptLoad As Object = Nothing
    ) As IWorkbook Implements IWorkbooks.Open

        ' Arguments go positionally in the order of Excel's Workbooks.Open, so reordering them
        ' would hand values to the wrong Excel parameters. Only format, origin, converter and
        ' corruptLoad pass through MissingHelper.Resolve; the rest, including Nothing passwords
        ' and False flags, are passed as they stand.
        Return GetChildObject(Of Workbook)(COMObject.Open(
        fileName, updateLinks, [readOnly], MissingHelper.Resolve(format), password, writeResPassword,
        ignoreReadOnlyRecommened, MissingHelper.Resolve(origin), delimeter, editable, notify,
        MissingHelper.Resolve(converter), addToMru, local, MissingHelper.Resolve(corruptLoad)))
    End Function

    ''' <summary>
    ''' Generic enumerator
    ''' </summary>
    ''' <returns></returns>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' <see cref="IEnumerable(Of IWorkbook)"/>
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEnumerator() As IEnumerator(Of IWorkbook) Implements IEnumerable(Of IWorkbook).GetEnumerator
        ' The enumerator walks Count and the zero-based Item of this collection.
        Return New IndexEnumerator(Of IWorkbook)(Me)
    End Function

End Class

''' <summary>
''' Wraps a sheet collection: a workbook's sheets, a subset picked by an array of names, or a
''' window's selected sheets.
''' </summary>
Public Class Worksheets
    Inherits ExcelObject
    Implements IWorksheets, IIndexEnumerable(Of IWorksheet)

    Public Overloads Function Clone() As IWorksheets Implements IWorksheets.Clone
        ' Shallow copy, as in Workbooks.Clone: reference-type fields are shared.
        Return DirectCast(MemberwiseClone(), IWorksheets)
    End Function

    Public Sub Copy(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing) Implements IWorksheets.Copy
        ' Each position has three cases: Nothing goes through MissingHelper.Resolve, a Worksheet
        ' is unwrapped to its NativeObject, and any other IWorksheet is passed as the object
        ' itself.
        Dim beforeSheet As Object
        If before Is Nothing Then
            beforeSheet = MissingHelper.Resolve(before)
        Else
            If TypeOf before Is Worksheet Then
                beforeSheet = CType(before, Worksheet).NativeObject
            Else
                beforeSheet = before
            End If
        End If

        Dim afterSheet As Object
        If after Is Nothing Then
            afterSheet = MissingHelper.Resolve(after)
        Else
            If TypeOf after Is Worksheet Then
                afterSheet = CType(after, Worksheet).NativeObject
            Else
                afterSheet = after
            End If
        End If

        ' VB late binding matches member names without regard to case, so the lowercase copy
        ' reaches the COM Copy method.
        COMObject.copy(beforeSheet, afterSheet)
    End Sub

    Public Sub [Select](Optional Replace As Boolean = True) Implements IWorksheets.Select
        ' Replace True makes these sheets the whole selection; False adds them to the current one.
        COMObject.Select(Replace)
    End Sub

    Public Sub New(ByVal COMWorksheets As Object)
        MyBase.New(COMWorksheets)
    End Sub

    Public Sub New(ByVal COMWorksheets As Object, parent As ExcelObject)
        MyBase.New(COMWorksheets, parent)
    End Sub

    Public Function Add(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing, Optional count As Integer = -1) As IWorksheet Implements IWorksheets.Add
        ' Unlike Copy, only Worksheet instances are unwrapped here; any other IWorksheet leaves
        ' its variable Nothing, so it reaches MissingHelper.Resolve just as an omitted argument
        ' would.
        Dim beforeSheet As Object = Nothing
        Dim afterSheet As Object = Nothing
        If before IsNot Nothing Then
            If TypeOf before Is Worksheet Then
                beforeSheet = CType(before, Worksheet).NativeObject
            End If
        End If
        If after IsNot Nothing Then
            If TypeOf after Is Worksheet Then
                afterSheet = CType(after, Worksheet).NativeObject
            End If
        End If
        ' The count default of -1 is also passed as Resolve's second argument, so Add() and
        ' Add(count:=-1) reach COM identically, while Add(count:=3) passes 3. The sheet COM
        ' returns is wrapped as a Worksheet.
        Return GetChildObject(Of Worksheet)(COMObject.add(MissingHelper.Resolve(beforeSheet), MissingHelper.Resolve(afterSheet), MissingHelper.Resolve(count, -1)))
    End Function

    Public ReadOnly Property Count As Integer Implements IWorksheets.Count, IIndexEnumerable(Of IWorksheet).Count
        Get
            Return COMObject.Count
        End Get
    End Property


    ''' <summary>
    ''' Returns Item with specified numeric index
    ''' </summary>
    ''' <param name="index">Item order index</param>
    ''' <returns></returns>
    Public ReadOnly Property Item(index As Integer) As IWorksheet Implements IIndexEnumerable(Of IWorksheet).Item, IWorksheets.Item
        Get
            ' Item(0) reads COMObject(1), the first sheet.
            Return GetChildObject(Of Worksheet)(COMObject(index + 1))
        End Get
    End Property


    ''' <summary>
    ''' Returns item with specified name
    ''' </summary>
    ''' <param name="name">Item name</param>
    ''' <returns></returns>
    Public ReadOnly Property Item(name As String) As IWorksheet Implements IWorksheets.Item
        Get
            Return GetChildObject(Of Worksheet)(COMObject(name))
        End Get
    End Property

    ''' <summary>
    ''' Gets collection containing sheet by specified names
    ''' </summary>
    ''' <param name="names">Array of worksheet names</param>
    ''' <returns></returns>
    Public ReadOnly Property Item(names As String()) As IWorksheets Implements IWorksheets.Item
        Get
            ' The whole name array goes to the COM default member, and the multi-sheet result is
            ' wrapped as a new Worksheets, so that group can be copied, selected or printed
            ' together.
            Return GetChildObject(Of Worksheets)(COMObject(names))
        End Get
    End Property

    ''' <summary>
    ''' Generic enumerator, you can use it explicitly:
    ''' <code>
    ''' Dim enumerator As IEnumerator
    ''' enumerator = CType(collection, IEnumerable).GetEnumerator()
    ''' </code>
    ''' </summary>
    ''' <returns></returns>
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' <see cref="IEnumerable(Of IWorksheet)"/>
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEnumerator() As IEnumerator(Of IWorksheet) Implements IEnumerable(Of IWorksheet).GetEnumerator
        ' Enumeration shares the zero-based Item above, so it visits sheets in collection order.
        Return New IndexEnumerator(Of IWorksheet)(Me)
    End Function

    Public Sub PrintOut(Optional from As Object = Nothing, Optional [to] As Object = Nothing, Optional copies As Object = Nothing, Optional preview As Object = Nothing, Optional printToFile As Object = Nothing, Optional collate As Object = Nothing, Optional prToFileName As Object = Nothing, Optional ignorePrintAreas As Object = Nothing) Implements IWorksheets.PrintOut
        ' All eight optionals pass through MissingHelper.Resolve and reach COM positionally, in
        ' the order the parameters are declared here.
        COMObject.PrintOut(MissingHelper.Resolve(from), MissingHelper.Resolve([to]), MissingHelper.Resolve(copies), MissingHelper.Resolve(preview), MissingHelper.Resolve(printToFile), MissingHelper.Resolve(collate), MissingHelper.Resolve(prToFileName), MissingHelper.Resolve(ignorePrintAreas))
    End Sub

End Class
