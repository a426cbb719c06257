' Wraps a gauge container whose layout is loaded from a visualisation's control XML after {@Name}
' placeholders are filled with parameter user values. A visualisation with control XML is given to
' the constructor, Parameters is set, and LoadControlFromXML then writes the substituted text to a
' memory stream and hands it to the container's serializer. Mouse handlers on the container turn
' dampening off on interactive pointers and knobs while the button is down and restore it on
' release, and they recreate the shared tooltip on each press and release. SetPointerValue clamps
' a value to the pointer's scale and sizes the dampening sweep time to the distance moved.
Imports System.Collections.ObjectModel
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports Dundas.Gauges.WinControl

Namespace Fenmetia.Insight
''' <summary>
''' Carries the token, new value and pointer of a user change for the UserValueChanged event.
''' </summary>
Public Class VisualisationUserValueChangedEventArg
    Inherits System.EventArgs

    Public Sub New(token As String, value As Object, pointer As PointerBase)
        Me.Token = token
        Me.Value = value
        Me.Pointer = pointer
    End Sub

    Public Property Token As String
    Public Property Value As Object
    Public Property Pointer As PointerBase

End Class

Public Class VisualisationControl

#Region " Private Properties "
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever container the
    ''' constructor assigns.
    ''' </summary>
    Private WithEvents _control As New GaugeContainer
    Private _xmlManager As Configuration.XMLManager
    Private _visualisationInfo As Configuration.IVisualisation
    ''' <summary>
    ''' Pointers and knobs whose dampening was switched off on mouse down, so that mouse up can
    ''' switch it back on; mouse up empties the list each time.
    ''' </summary>
    Private _pointersNeedDampening As New List(Of PointerBase)
    ''' <summary>
    ''' Set when a user change is pending; mouse up clears it only after event arguments are
    ''' produced.
    ''' </summary>
    Private _userValueChanged As Boolean
    Private _valueChangedTo As Object
    Private _activePointer As PointerBase
    ''' <summary>
    ''' Shared by every instance, so all controls use one tooltip, which the mouse handlers dispose
    ''' and replace.
    ''' </summary>
    Private Shared _toolTip As New ToolTip
#End Region

#Region " Public Properties "
    Public Property Parameters As Configuration.ParameterCollection
    ''' <summary>
    ''' Scales the dampening sweep time computed in SetPointerValue.
    ''' </summary>
    Public Property DampeningSweepTimeMultiplier As Double
#End Region

#Region " Getters And Setters "
    Public ReadOnly Property Control As GaugeContainer
        Get
            Return _control
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _visualisationInfo.Name
        End Get
    End Property
#End Region

    Public Event UserValueChanged(sender As Object, e As VisualisationUserValueChangedEventArg)

    ''' <summary>
    ''' A Nothing visualisation or ControlDefinition raises a NullReferenceException here rather
    ''' than the ArgumentException.
    ''' </summary>
    Public Sub New(control As GaugeContainer, visualisation As Configuration.IVisualisation)
        'Check the visualisation has a control xml.
        If visualisation.ControlDefinition.ControlXml Is Nothing Then Throw New ArgumentException("Visualisation has no control definition.", "visualisationInfo")

        _control = control
        _visualisationInfo = visualisation
        _xmlManager = New Configuration.XMLManager(visualisation.ControlDefinition.ControlXml.OuterXml)
    End Sub

    ''' <summary>
    ''' Creates its own empty container to load the XML into.
    ''' </summary>
    Public Sub New(visualisation As Configuration.IVisualisation)
        Me.New(New GaugeContainer, visualisation)
    End Sub

    Public Sub LoadControlFromXML()
        If _visualisationInfo Is Nothing OrElse _visualisationInfo.ControlDefinition Is Nothing OrElse _visualisationInfo.ControlDefinition.ControlXml Is Nothing Then
            Throw New InvalidOperationException("_visualisationInfo is nothing or it's control definition is not defined.")
        End If

        Using ms As New IO.MemoryStream
            ' The writer is left undisposed because disposing it would also close the memory
            ' stream before the serializer reads it.
            Dim iStreamWriter As New IO.StreamWriter(ms)

            'Replace parameters in the XML source.
            Dim iSource As String
            Try
                ' When Parameters is Nothing, the control XML is loaded without substitution.
                iSource = Me.ReplaceUserValues(_visualisationInfo.ControlDefinition.ControlXml.OuterXml, Parameters)
            Catch ex As Exception
                Throw
            End Try
            iStreamWriter.Write(iSource)
            ' Flush moves the buffered text into the stream, and the rewind makes the serializer
            ' read from the start instead of from the end.
            iStreamWriter.Flush()
            ms.Position = 0

            Try
                _control.Serializer.Load(ms)
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Sub

    Public Sub SetGaugeAttributes()
        Dim iDamp As Integer = 0
        'call SetGaugeAttribute for each attribute
        For Each parameter In Parameters
            If Not SetGaugeAttribute(parameter.Name, parameter.UserValue.Value, False) Then iDamp += 1
        Next
        Dim oldiDamp As Integer = 0

        'Try again
        While iDamp <> oldiDamp
            iDamp = oldiDamp
            oldiDamp = 0
            For Each parameter In Parameters
                If Not SetGaugeAttribute(parameter.Name, parameter.UserValue.Value, False) Then oldiDamp += 1
            Next
        End While

        'If we get here then all the stuff that can be set has been done. The rest should be ignored, but we should show the error message for these.
        If oldiDamp > 0 Then
            For Each parameter In Parameters
                SetGaugeAttribute(parameter.Name, parameter.UserValue.Value, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False without acting when the value is Nothing or its text is empty; any other value
    ''' raises NotSupportedException, which propagates out of SetGaugeAttributes.
    ''' </summary>
    Public Function SetGaugeAttribute(token As String, value As Object, showErrorMessages As Boolean) As Boolean
        If value Is Nothing OrElse value.ToString.Equals(String.Empty) Then
            'Do nothing
            Return False
        Else
            Throw New NotSupportedException
        End If
    End Function

#Region " Static methods "
    ''' <summary>
    ''' The walk starts at OwnerElement because an attribute's ParentNode is Nothing. It stops at
    ''' the node whose parent is Nothing, so the document node is not pushed. For attribute X on
    ''' GaugeCore/CircularGauges/CircularGauge the pushes are X, CircularGauge, CircularGauges,
    ''' GaugeCore, so pops run from the root down.
    ''' </summary>
    Private Shared Function GenerateXMLNodeStack(attribute As Xml.XmlAttribute) As Stack(Of Xml.XmlNode)
        Dim iNode As Xml.XmlNode = attribute.OwnerElement
        'Create a stack of the element, from the root to the atribute. This is so we can use reflection to trace back down the hierarchy to the attribute.
        Dim iElementStack As New Stack(Of Xml.XmlNode)
        iElementStack.Push(attribute)
        While iNode.ParentNode IsNot Nothing
            iElementStack.Push(iNode)
            iNode = iNode.ParentNode
        End While
        Return iElementStack
    End Function
    
    ''' <summary>
    ''' Follows the node stack through the container's object graph by reflection and returns the
    ''' object that owns the attribute. The loop ends once only the attribute is left, so that last
    ''' pop is discarded. For the stack above: GaugeCore gives _control; CircularGauges gives that
    ''' property's collection; for the CircularGauge element, a NamedCollection is indexed by its
    ''' Name attribute; and the gauge is returned.
    ''' </summary>
    Private Function GetGaugeObject(userAttribute As Xml.XmlAttribute) As Object
        Dim iNodeStack As Stack(Of Xml.XmlNode) = GenerateXMLNodeStack(userAttribute)
        Dim iReturnValue As Object = Nothing
        'The bottom two nodes should be the attribute name and its containing element type.
        Dim iNode = iNodeStack.Pop
        While iNodeStack.Count > 0
            ' The root must be named GaugeCore, because any other first node would call GetType on
            ' Nothing.
            If iNode.Name = "GaugeCore" Then
                iReturnValue = _control
            ElseIf TypeOf iReturnValue Is NamedCollection Then
                'Its probably a collection so use the name of the object
                iReturnValue = iReturnValue.GetType.GetProperty("Item").GetValue(iReturnValue, {iNode.Attributes("Name").Value})
            Else
                ' Element names must match property names exactly.
                iReturnValue = iReturnValue.GetType.GetProperty(iNode.Name).GetValue(iReturnValue, Nothing)
            End If
            iNode = iNodeStack.Pop
        End While
        Return iReturnValue
    End Function

    Private Shared Function ReplaceUserValues(source As String, parameters As configuration.ParameterCollection) As String
        'Replace any user values.
        If parameters IsNot Nothing Then
            For Each iParam In parameters
                If iParam.UserValue.Value IsNot Nothing AndAlso Not iParam.UserValue.IsMissing Then
                    If String.IsNullOrWhiteSpace(iParam.UserValue.Value.ToString) And iParam.DataType = DataType.da_String AndAlso iParam.DefaultValue IsNot Nothing Then
                        'If the user value normally represents a text value, but the value is blank, then replace with a blank string, so things don't mess up.
                        source = source.Replace("{@" & iParam.Name & "}", iParam.DefaultValue)
                    Else 'Just try to replace it!
                        Dim iNumeric As Double
                        ' Parsing uses the current culture and writing uses the invariant culture,
                        ' so "1,5" in a comma-decimal culture becomes "1.5". String parameters are
                        ' parsed too, so "007" becomes "7".
                        If Double.TryParse(iParam.UserValue.Value.ToString, iNumeric) Then
                            'Treat all parameter values as if it's numeric local.
                            source = source.Replace("{@" & iParam.Name & "}", iNumeric.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
                        Else
                            ' Non-numeric text is XML-escaped, for example "<" becomes "&lt;", so
                            ' that it cannot break the markup being loaded.
                            source = source.Replace("{@" & iParam.Name & "}", System.Security.SecurityElement.Escape(iParam.UserValue.Value.ToString))
                        End If
                    End If
                End If
            Next
        End If
        Return source
    End Function

    ''' <summary>
    ''' The tip appears after the mouse rests for 500 ms and hides after 1000 ms. ShowAlways lets it
    ''' show even when the form is not active.
    ''' </summary>
    Public Shared Sub ShowToolTip(control As System.Windows.Forms.Control, Text As String)
        With _toolTip
            'Change the tooltip so that it appears when the mouse is stationary at a location.
            .UseAnimation = True
            .ShowAlways = True
            .AutoPopDelay = 1000
            .InitialDelay = 500
            .ReshowDelay = 0
            .UseFading = True

            .SetToolTip(control, Text)
        End With
    End Sub

#End Region

#Region " Events "
    ''' <summary>
    ''' Knobs lose dampening whenever it is on, while circular and linear pointers lose it only when
    ''' they are also interactive. A dragged pointer then follows the mouse without lag. Replacing
    ''' the tooltip closes any tip that is still showing.
    ''' </summary>
    Private Sub _control_MouseDown(sender As Object, e As System.EventArgs) Handles _control.MouseDown
        For Each gauge As CircularGauge In _control.CircularGauges
            For Each iKnob As Knob In gauge.Knobs
                If iKnob.DampeningEnabled Then
                    'Record the current state
                    iKnob.DampeningEnabled = False
                    'Record that we changed it.
                    _pointersNeedDampening.Add(iKnob)
                End If
            Next
            For Each iPointer As CircularPointer In gauge.Pointers
                If iPointer.DampeningEnabled AndAlso iPointer.Interactive Then
                    'Record the current state
                    iPointer.DampeningEnabled = False
                    'Record that we changed it.
                    _pointersNeedDampening.Add(iPointer)
                End If
            Next
        Next

        For Each gauge As LinearGauge In _control.LinearGauges
            For Each iPointer As LinearPointer In gauge.Pointers
                If iPointer.DampeningEnabled AndAlso iPointer.Interactive Then
                    'Record the current state
                    iPointer.DampeningEnabled = False
                    'Record that we changed it.
                    _pointersNeedDampening.Add(iPointer)
                End If
            Next
        Next

        'Close the active tooltip!
        _toolTip.Dispose()
        _toolTip = New ToolTip
    End Sub

    Private Sub _control_MouseUp(sender As Object, e As EventArgs) Handles _control.MouseUp
        If _pointersNeedDampening.Count > 0 Then
            ' Walking backwards means that each RemoveAt takes the last item, so the indexes not
            ' yet visited stay valid.
            For iCounter = _pointersNeedDampening.Count - 1 To 0 Step -1
                _pointersNeedDampening(iCounter).DampeningEnabled = True
                _pointersNeedDampening.RemoveAt(iCounter)
            Next
            If _control.CircularGauges.Count > 0 Then
                _control.CircularGauges(0).Scales(0).Maximum = _control.CircularGauges(0).Scales(0).Maximum
            End If

        End If

        ' The event fires only when arguments are produced, and only then is the pending flag
        ' cleared.
        If _userValueChanged Then
            Dim iArgs As VisualisationUserValueChangedEventArg = Me.getUserValueChangedEventArg(_valueChangedTo)
            If iArgs IsNot Nothing Then
                _userValueChanged = False
                RaiseEvent UserValueChanged(Me, iArgs)
            End If
        End If

        'Close the tip
        _toolTip.Dispose()
        _toolTip = New ToolTip
    End Sub

    Private Function getUserValueChangedEventArg(newValue As Object) As VisualisationUserValueChangedEventArg
        Return Nothing
    End Function

    Private Sub GaugeContainer1_PointerPositionChange(sender As Object, e As ValueChangedEventArgs) Handles _control.PointerPositionChange

    End Sub

    ''' <summary>
    ''' Clamps newValue to the pointer's scale and sets a sweep time proportional to the scale span
    ''' over the distance moved. Example: min 0, max 100, old 20, new 70, multiplier 2 gives
    ''' 2*100/50 = 4; a RefreshRate of 50 scales it by 1-0.1, giving 3.6. When new equals old, the
    ''' division gives positive infinity, which the cap turns into 100. A gauge that is neither
    ''' circular nor linear leaves the bounds at 0, so the value is clamped to 0.
    ''' </summary>
    Private Sub SetPointerValue(pointer As PointerBase, gauge As Dundas.Gauges.WinControl.GaugeBase, oldValue As Double, newValue As Double)
        Dim iMinimum As Double
        Dim iMaximum As Double
        If TypeOf gauge Is CircularGauge Then
            iMinimum = DirectCast(gauge, CircularGauge).Scales.Item(pointer.ScaleName).Minimum
            iMaximum = DirectCast(gauge, CircularGauge).Scales.Item(pointer.ScaleName).Maximum
        ElseIf TypeOf gauge Is LinearGauge Then
            iMinimum = DirectCast(gauge, LinearGauge).Scales.Item(pointer.ScaleName).Minimum
            iMaximum = DirectCast(gauge, LinearGauge).Scales.Item(pointer.ScaleName).Maximum
        End If
        If newValue < iMinimum Then newValue = iMinimum
        If newValue > iMaximum Then newValue = iMaximum
        With pointer
            'Uppdate the sweep time for dampening
            .DampeningSweepTime = Me.DampeningSweepTimeMultiplier * (iMaximum - iMinimum) / Math.Abs(newValue - oldValue)
            'Limited to 100 seconds
            If .DampeningSweepTime > 100 Then .DampeningSweepTime = 100
            'Roll back the dampening display time by the refresh rate used by the control.
            .DampeningSweepTime = .DampeningSweepTime * (1 - _control.RefreshRate * 0.002)
            .Value = newValue
        End With
    End Sub
#End Region


End Class
End Namespace
