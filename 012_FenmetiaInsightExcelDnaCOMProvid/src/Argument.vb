' Wraps one value passed to or returned from Excel, keeping strings in interned form so equal text
' shares one instance. Both Nothing and System.Reflection.Missing count as missing. Clone copies
' the held value into a new argument, and Equals and GetHashCode work on the held value, so an
' argument matches the raw value it holds.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Argument
    Implements Fenmetia.Insight.Interfaces.Excel.IArgument

    Private _value As Object

    Public Sub New(value As Object)
        If TypeOf value Is String Then
            _value = String.Intern(value)
        Else
            _value = value
        End If
    End Sub

#Region "COM Object"

#Region "IArgument"

    Public ReadOnly Property IsMissing As Boolean Implements IArgument.IsMissing
        Get
            ' Both an unset value and Reflection.Missing report as missing, so callers test one
            ' property for either form of omitted argument.
            Return _value Is Nothing OrElse TypeOf _value Is System.Reflection.Missing
        End Get
    End Property

    Public Property Value As Object Implements IArgument.Value
        Get
            Return _value
        End Get
        Set

            ' An argument may not hold another argument; trying to nest one throws
            ' ArgumentException.
            If TypeOf Value Is IArgument Then Throw New ArgumentException()

            If _value IsNot Nothing AndAlso TypeOf Value Is String Then
                _value = String.Intern(Value)
            Else
                _value = Value
            End If

        End Set
    End Property

    Public Overrides Function ToString() As String Implements IArgument.ToString
        Dim result As String = String.Empty
        If Value IsNot Nothing Then result = Value.ToString()
        Return result
    End Function

    Public Overloads Function Clone() As IArgument Implements IArgument.Clone
        Return New Argument(Value)
    End Function
    Private Overloads Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

#End Region

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Compares the held value with obj, or with obj's held value when obj is an argument,
        ' so an argument holding "A" equals the plain string "A".
        Dim other As Argument = TryCast(obj, Argument)
        If other IsNot Nothing Then obj = other.Value
        Return Object.Equals(Value, obj)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Kept in step with Equals: the hash is the held value's own hash, so an argument holding
        ' "A" and the plain string "A" hash alike, and Nothing gives 0.
        If Value Is Nothing Then Return 0
        Return Value.GetHashCode
    End Function

End Class
