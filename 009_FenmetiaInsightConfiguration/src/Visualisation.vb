' Wraps a visualisation info, keeping its control definition and insert size mode, and supplies a
' ribbon button item for it. The control definition is built lazily from the stored interface
' value, and MergeWith replaces that value and the size mode with those of later sources.
Namespace Fenmetia.Insight.Configuration
    Public Class Visualisation
        Inherits XDIFObjectBase
        Implements IVisualisation

        Private _iControlDefinition As IControlDefinition
        Private _controlDefinition As ControlDefinition
        Private _insertSizeMode As VisualisationInsertSizeMode

        Public Sub New(ByVal visualisationInfo As VisualisationInfo)
            MyBase.New(visualisationInfo)
            _iControlDefinition = visualisationInfo.ControlDefinition
            _insertSizeMode = visualisationInfo.InsertSizeMode
        End Sub
        Public ReadOnly Property ControlDefinition As ControlDefinition
            Get
                ' Built on the first read and reused afterwards. It stays Nothing while no
                ' definition has been supplied.
                If _controlDefinition Is Nothing AndAlso _iControlDefinition IsNot Nothing Then
                    _controlDefinition = New ControlDefinition(_iControlDefinition)
                End If

                Return _controlDefinition
            End Get
        End Property
        Public Overloads Sub MergeWith(ByVal item As IVisualisation)
            MyBase.MergeWith(item)

            If item.ControlDefinition IsNot Nothing Then
                ' A missing definition in item keeps the current one, but the size mode is always
                ' overwritten.
                _iControlDefinition = item.ControlDefinition
            End If
            _insertSizeMode = item.InsertSizeMode
        End Sub
        Public Overrides ReadOnly Property RibbonButtonXML As String
            Get
                ' The label comes escaped from Me(False); the name is escaped here.
                Dim result As String = "<item id='" + System.Security.SecurityElement.Escape(Name) + "' label='" + Me(False) + "' "
                ' The image id ends with the load time in ticks, so each loaded instance gets its
                ' own image key.
                result += "image='" + System.Security.SecurityElement.Escape(Name) + "_asat_" & _dateLoaded.Ticks & "' />"
                Return result
            End Get
        End Property

        Public Overrides Function Clone() As XDIFObjectBase
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' The interface gets the same lazily built ControlDefinition as the public property.
        ''' </summary>
        Private ReadOnly Property ControlDefinition1 As IControlDefinition Implements IVisualisation.ControlDefinition
            Get
                Return Me.ControlDefinition
            End Get
        End Property
        Public ReadOnly Property InsertSizeMode As VisualisationInsertSizeMode Implements IVisualisation.InsertSizeMode
            Get
                Return _insertSizeMode
            End Get
        End Property

        ''' <summary>
        ''' Set once, in UTC, when the instance is created, and used only for the ribbon image id.
        ''' </summary>
        Private ReadOnly _dateLoaded As Date = Date.UtcNow
    End Class
End Namespace
