' Lets derived user controls bind a control property to a data source that raises property-change
' notifications, and raise a ResizeHost event that carries a size. Both overloads go through the
' five-argument DataBindControl, which clears the control's existing bindings before it adds a new
' one.
Imports System.ComponentModel

Namespace Fenmetia.Insight

    Public Class ExtendedUserControl

        Public Event ResizeHost(sender As Object, e As SizeEventArgs)

        ''' <summary>
        ''' Overridable, so a subclass can act before or instead of raising ResizeHost, which always
        ''' passes this control as sender.
        ''' </summary>
        Public Overridable Sub OnResizeHost(ByVal e As SizeEventArgs)
            RaiseEvent ResizeHost(Me, e)
        End Sub

        Public Class SizeEventArgs
            Inherits EventArgs

            Private _size As Size
            Public ReadOnly Property Size As Size
                Get
                    Return _size
                End Get
            End Property

            Public Sub New(size As Size)
                _size = size
            End Sub
        End Class

        Protected Sub DataBindControl(ctrl As Control, propertyName As String, dataSource As INotifyPropertyChanged, dataMember As String)
            ' Uses a normal, non-opposite binding.
            DataBindControl(ctrl, propertyName, dataSource, dataMember, False)
        End Sub

        Protected Sub DataBindControl(ctrl As Control, propertyName As String, dataSource As INotifyPropertyChanged, dataMember As String, oppositeBind As Boolean)
            ' Clearing first leaves ctrl with only the binding added by this call, so it replaces
            ' bindings made earlier on any property.
            ctrl.DataBindings.Clear()
            If oppositeBind Then
                ctrl.DataBindings.Add(New OppositeBinding(propertyName, dataSource, dataMember))
            Else
                ' Update the data source as soon as the property changes, as opposed to the default update on validation
                ctrl.DataBindings.Add(propertyName, dataSource, dataMember, False, DataSourceUpdateMode.OnPropertyChanged)
            End If
        End Sub

    End Class

End Namespace
