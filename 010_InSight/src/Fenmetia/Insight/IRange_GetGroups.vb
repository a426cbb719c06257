' Splits a row or column range into consecutive outline segments, each stored as a GroupRange with
' its expand state and outline level. It walks the target one column or row at a time, compares
' each outline level with the previous one, and asks ExpandCollapseTestX whether a boundary sits
' there. When it does, the span since the last boundary is emitted and the next span starts just
' after it. With grow set, the target is first replaced by its enclosing group.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports BindingFlags = System.Reflection.BindingFlags

Namespace Fenmetia.Insight
Public Module IRange_GetGroups

    <Extension>
    Friend Function GetGroups(target As IRange, _
        objectType As XDIFObjectType, _
        Optional ByVal level As Integer = 0, _
        Optional ByVal grow As Boolean = False) As IList(Of GroupRange)

        'Only supports rows and columns
        If Not objectType.In(XDIFObjectType.Column, XDIFObjectType.Row) Then
            ' Only Column and Row are accepted; any other type throws before any range is read.
            Throw New ArgumentException("ObjectType not supported", NameOf(objectType))
        End If

        Dim ranges As New List(Of GroupRange)
        Dim firstIndex As Integer = 1

        'If the target is supposed to grow, check
        If grow Then target = target.GetGroup(objectType)

        Select Case objectType
            Case XDIFObjectType.Column
                Dim lastOutlineLevel As Integer = 0
                For columnIndex As Integer = 1 To target.ColumnCount
                    Dim currentOutlineLevel As Integer = CInt(target.Columns(columnIndex).OutlineLevel)
                    ' A column is a candidate when its level equals the requested level, or, with
                    ' level 0, when its level is above 1 or differs from the previous one; for
                    ' example, levels 1, 1, 2 make columns 1 and 3 candidates.
                    If currentOutlineLevel = level OrElse ((level = 0) AndAlso (currentOutlineLevel > 1 OrElse currentOutlineLevel <> lastOutlineLevel)) Then
                        Dim expandState As Boolean
                        If Not ExcelStateManager.HasUserCancelled() AndAlso target.Columns(columnIndex).ExpandCollapseTestX(objectType, expandState) Then
                            With target.Worksheet
                                ' Offsets are 1-based within the target, so ColumnFirst 5,
                                ' firstIndex 2 and columnIndex 3 give sheet columns 6 to 7 across
                                ' all target rows.
                                Dim columnRange As IRange = .Range(target.RowFirst, target.RowLast, _
                                        target.ColumnFirst + firstIndex - 1, _
                                        target.ColumnFirst + columnIndex - 1)
                                ranges.Add(New GroupRange(columnRange, expandState, currentOutlineLevel))
                                firstIndex = columnIndex + 1
                            End With
                        End If
                    End If
                    lastOutlineLevel = currentOutlineLevel
                Next
            Case Else
                'Rows
                Dim lastOutlineLevel As Integer = 0
                For rowIndex As Integer = 1 To target.RowCount
                    Dim currentOutlineLevel As Integer = CInt(target.Rows(rowIndex).OutlineLevel)
                    If currentOutlineLevel = level OrElse ((level = 0) AndAlso (currentOutlineLevel > 1 OrElse currentOutlineLevel <> lastOutlineLevel)) Then
                        Dim expandState As Boolean
                        ' Once HasUserCancelled reports true, no further segments are added,
                        ' though the loop still runs to the end.
                        If Not ExcelStateManager.HasUserCancelled() AndAlso target.Rows(rowIndex).ExpandCollapseTestX(objectType, expandState) Then
                            With target.Worksheet
                                Dim rowRange As IRange = .Range(target.RowFirst + firstIndex - 1, target.RowFirst + rowIndex - 1, _
                                            target.ColumnFirst, target.ColumnLast)
                                ranges.Add(New GroupRange(rowRange, expandState, currentOutlineLevel))
                                firstIndex = rowIndex + 1
                            End With
                        End If
                    End If
                    lastOutlineLevel = currentOutlineLevel
                Next
        End Select

        GetGroups = ranges

    End Function
End Module
End Namespace
