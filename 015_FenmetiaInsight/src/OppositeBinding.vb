Namespace Fenmetia.Insight
    ''' <summary>
    ''' Binds a Boolean control property to the negation of a Boolean data member (e.g. Enabled to
    ''' IsBusy), updated as soon as the property changes.
    ''' </summary>
    Public Class OppositeBinding
        Inherits Binding

        Public Sub New(propertyName As String, dataSource As Object, dataMember As String)
            MyBase.New(propertyName, dataSource, dataMember, True, DataSourceUpdateMode.OnPropertyChanged)
        End Sub

        Protected Overrides Sub OnFormat(cevent As ConvertEventArgs)
            MyBase.OnFormat(cevent)
            If TypeOf cevent.Value Is Boolean Then cevent.Value = Not CBool(cevent.Value)
        End Sub

        Protected Overrides Sub OnParse(cevent As ConvertEventArgs)
            MyBase.OnParse(cevent)
            If TypeOf cevent.Value Is Boolean Then cevent.Value = Not CBool(cevent.Value)
        End Sub

    End Class
End Namespace
