' Wraps a late-bound Excel COM name object behind the IName interface. Each property read or write
' goes straight to the wrapped COMObject. Parent and RefersToRange pass the COM objects they get
' back through GetChildObject, so callers receive wrapper types rather than raw COM objects.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Name : Inherits ExcelObject : Implements IName

#Region "Constructor"

    Public Sub New(ByVal COMName As Object)
        MyBase.New(COMName)

    End Sub


    Public Sub New(ByVal COMName As Object, ByVal parent As ExcelObject)
        MyBase.New(COMName, parent)

    End Sub


#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Shadows hides the base Clone so IName callers get an IName back; the base result is cast to
    ''' Name.
    ''' </summary>
    Public Shadows Function Clone() As IName Implements IName.Clone
        Return CType(MyBase.Clone, Name)

    End Function

    Public Sub Delete() Implements IName.Delete
        COMObject.Delete()

    End Sub


#End Region


#Region "Public Properties"

    Public ReadOnly Property Name As String Implements IName.Name
        Get
            Return COMObject.Name

        End Get
    End Property


    Public ReadOnly Property Parent As Object
        Get
            Dim ParentObject As Object
            Dim COMParent As Object

            COMParent = COMObject.Parent

            ' TypeName gives the COM class name of the parent. Only Worksheet and Workbook parents
            ' are wrapped; any other parent yields Nothing.
            Select Case TypeName(COMParent)
                Case "Worksheet" : ParentObject = GetChildObject(Of Worksheet)(COMParent)
                Case "Workbook" : ParentObject = GetChildObject(Of Workbook)(COMParent)

                Case Else : ParentObject = Nothing

            End Select

            Return ParentObject

        End Get
    End Property


    Public Property RefersTo As String Implements IName.RefersTo
        Get
            Return COMObject.RefersTo

        End Get
        Set(value As String)
            COMObject.RefersTo = value

        End Set
    End Property


    Public Property RefersToLocal As String Implements IName.RefersToLocal
        Get
            Return COMObject.RefersToLocal

        End Get
        Set(value As String)
            COMObject.RefersToLocal = value

        End Set
    End Property


    Public ReadOnly Property RefersToRange As IRange Implements IName.RefersToRange
        Get
            Dim COMrange As Object

            ' A COMException from RefersToRange, as when the name holds a constant or formula
            ' rather than a range, becomes Nothing, so callers test for Nothing instead of
            ' catching.
            Try
                COMrange = COMObject.RefersToRange
                Return GetChildObject(Of Range)(COMrange)

            Catch ex As System.Runtime.InteropServices.COMException
                Return Nothing

            End Try

        End Get
    End Property


    Public Property Value As String Implements IName.Value
        Get
            Return COMObject.Value

        End Get
        Set(newValue As String)
            COMObject.Value = newValue

        End Set
    End Property


    Public ReadOnly Property Visible As Boolean
        Get
            Return COMObject.visible

        End Get
    End Property


#End Region


#Region "Public Operators"

    ''' <summary>
    ''' Returns the defined name's text, so a Name shows as that text in lists and string output.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name

    End Function

#End Region

End Class
