' View of one node identified by Guid, with navigate, refresh and save operations.
Namespace Fenmetia.Insight
Public Interface INodeDetailsView
    ReadOnly Property NodeId As Guid

    Sub Navigate(nodeDetailArgs As INavigateArgs)
    Sub Refresh()

    Sub SaveChanges()
End Interface
End Namespace
