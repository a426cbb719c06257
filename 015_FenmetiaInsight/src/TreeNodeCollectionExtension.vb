Imports System.Reflection
Imports System.Windows.Forms

Namespace Fenmetia.Insight
Friend Module TreeNodeCollectionExtension

  Public Sub ClearChecks(target As TreeNodeCollection)

    For Each item As TreeNode In target
      ' Children are cleared before their parent. Only checked nodes are written, so check events
      ' fire only for nodes that change.
      ClearChecks(item.Nodes)
      If item.Checked Then item.Checked = False
    Next

  End Sub

  ' Recursive method to walk down the tree looking for checked nodes.
  Public Function CheckedCount(target As TreeNodeCollection) As Integer

    ' Nodes are counted at every depth, so a checked parent and its checked child count as two. An
    ' empty collection gives zero.
    Dim result As Integer

    ' Iterate through all the nodes in this collection.
    For Each item As TreeNode In target


      ' Check to see whether the node is checked.
      If item.Checked = True Then

        result += 1

      End If

      ' Call CheckedCount recursively to check any child nodes and
      ' increment our result if any are checked.
      result += CheckedCount(item.Nodes)

    Next

    ' Return the result.
    Return result

  End Function

End Module
End Namespace
