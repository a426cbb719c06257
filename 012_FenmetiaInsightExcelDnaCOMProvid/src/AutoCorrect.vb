' Exposes a set of on/off auto-correct settings through the IAutoCorrect interface by forwarding
' each property read and write straight to a wrapped COM object held by the ExcelObject base
' class. The object is late-bound, so each member name is looked up at run time and the result is
' converted to Boolean on return. Nothing is cached, so every get is a fresh COM call and every
' set takes effect on the COM side at once.
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Auto correct class.
''' </summary>
Public Class AutoCorrect
    Inherits ExcelObject
    Implements IAutoCorrect

    ''' <summary>
    ''' Creates an auto correct object.
    ''' </summary>
    ''' <param name="COMObject">COM object for Auto correct.</param>
    ''' <param name="parent">Parent object.</param>
    Public Sub New(COMObject As Object, parent As ExcelObject)
        ' Only a constructor with a parent is offered here, so each instance is created as a child
        ' of another ExcelObject; the base class keeps the COM reference that all the properties
        ' use.
        MyBase.New(COMObject, parent)
    End Sub

    ''' <inheritdoc/>
    Property AutoExpandListRange As Boolean Implements IAutoCorrect.AutoExpandListRange
        Get
            ' Any exception from the late-bound COM call, or from converting its result to
            ' Boolean, reaches the caller unhandled, as in every other property of this class.
            Return MyBase.COMObject.AutoExpandListRange
        End Get
        Set(value As Boolean)
            MyBase.COMObject.AutoExpandListRange = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property AutoFillFormulasInLists As Boolean Implements IAutoCorrect.AutoFillFormulasInLists
        Get
            Return MyBase.COMObject.AutoFillFormulasInLists
        End Get
        Set(value As Boolean)
            MyBase.COMObject.AutoFillFormulasInLists = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property CapitalizeNamesOfDays As Boolean Implements IAutoCorrect.CapitalizeNamesOfDays
        Get
            Return MyBase.COMObject.CapitalizeNamesOfDays
        End Get
        Set(value As Boolean)
            MyBase.COMObject.CapitalizeNamesOfDays = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property CorrectCapsLock As Boolean Implements IAutoCorrect.CorrectCapsLock
        Get
            Return MyBase.COMObject.CorrectCapsLock
        End Get
        Set(value As Boolean)
            MyBase.COMObject.CorrectCapsLock = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property CorrectSentenceCap As Boolean Implements IAutoCorrect.CorrectSentenceCap
        Get
            Return MyBase.COMObject.CorrectSentenceCap
        End Get
        Set(value As Boolean)
            MyBase.COMObject.CorrectSentenceCap = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property DisplayAutoCorrectOptions As Boolean Implements IAutoCorrect.DisplayAutoCorrectOptions
        Get
            Return MyBase.COMObject.DisplayAutoCorrectOptions
        End Get
        Set(value As Boolean)
            MyBase.COMObject.DisplayAutoCorrectOptions = value
        End Set
    End Property

    ''' <inheritdoc/>
    Property TwoInitialCapitals As Boolean Implements IAutoCorrect.TwoInitialCapitals
        Get
            Return MyBase.COMObject.TwoInitialCapitals
        End Get
        Set(value As Boolean)
            MyBase.COMObject.TwoInitialCapitals = value
        End Set
    End Property
End Class
