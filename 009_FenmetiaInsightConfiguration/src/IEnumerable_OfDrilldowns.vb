' Works out the visibility of several drilldowns from one set of user values.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
Public Module IEnumerable_OfDrilldowns

    <Runtime.CompilerServices.Extension>
    Public Sub ResolveVisibilities(target As IEnumerable(Of DrillDown), fun As [Function], userValues As IEnumerable(Of String))
        'Default the user values
        Dim arguments As List(Of IArgument) = ExcelProviders.Application.CreateArgumentCollection(userValues)
        ' The connection and runtime parameters are built once from the arguments, then shared by
        ' every drilldown in the loop below.
        Dim connection As Connection = ConnectionManager.GetConnection(fun, arguments)
        Dim parameterCollection As ParameterCollection = ParameterCollection.CreateRuntimeParameters(fun, connection, arguments)

        For Each drillDown In target
            drillDown.ResolveVisibility(parameterCollection, connection)
        Next
    End Sub

End Module
End Namespace
