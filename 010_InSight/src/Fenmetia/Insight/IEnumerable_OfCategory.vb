Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel


Namespace Fenmetia.Insight


    ''' <summary>
    ''' Provides extension methods for the <see cref="IEnumerable(Of Category)"/> class.
    ''' </summary>
    Public Module IEnumerable_OfCategory

        ''' <summary>
        ''' Returns a list of ribbon xml corresponding to the categories, 
        ''' one item per top level category group.
        ''' </summary>
        ''' <param name="source">The source categories to process.</param>
        ''' <param name="objectType">The <see cref="XDIFObjectType"/> to process.</param>
        ''' <returns>A list of category xml.</returns>
        <Extension>
        Public Function ToRibbonXML(ByVal source As IEnumerable(Of Category),
                                    ByVal objectType As XDIFObjectType) As IList(Of String)

            ' One entry is added per group, in the order each key first appears in source. All
            ' categories without a submenu share the empty-string key.
            Dim ribbonXMLs As New List(Of String)

            ' group by the top level category.
            Dim groups = source.GroupBy(Function(cat) If(cat.HasSubMenu, cat.Description, String.Empty))

            ' With a single group no wrapping menu is written, even when its categories have
            ' submenus.
            Dim hasMultipleGroups As Boolean = (groups.Count > 1)

            'Build the buttons for each group
            For Each group In groups

                Dim currentXML As String = String.Empty

                ' determine if there is a top level menu for the categories.
                Dim beginsCategory = (hasMultipleGroups AndAlso group.First.HasSubMenu)

                ' One separator comes before the whole group if any of its categories sets
                ' BeginGroup.
                If group.Any(Function(c) c.BeginGroup) Then
                    ' begin a group for the categories.
                    currentXML &= String.Format("<menuSeparator id='separator{0}' />", Guid.NewGuid)
                End If

                If beginsCategory Then
                    ' The & is doubled before XMLEncodeX runs, so any & the encoder writes in its
                    ' own entities stays single.
                    Dim starter As String = XMLEncodeX(group.Key.Replace("&", "&&"))
                    ' Guid.NewGuid keeps every menu and separator id unique across calls.
                    currentXML &= String.Format("<menu id='Category{0}' label='{1}'> ", Guid.NewGuid, starter)
                End If

                ' Get categories for the group.
                currentXML &= GetCategoriesRibbonXML(group, objectType)

                ' End the category menu if necessary.
                If beginsCategory Then currentXML &= "</menu>"

                ribbonXMLs.Add(currentXML)

            Next


            Return ribbonXMLs

        End Function


        ''' <summary>
        ''' Retrieves categories XMLibbon.
        ''' </summary>
        ''' <returns>A string containing the categories xml.</returns>
        ''' <param name="categories">The <see cref="Category"></see> for which to retrieve
        ''' the ribbon XML.</param>
        ''' <param name="objectType">The object type to get ribbon XML for.</param>
        Private Function GetCategoriesRibbonXML(ByVal categories As IEnumerable(Of Category),
                                                ByVal objectType As XDIFObjectType) As String

            Dim xml As String = String.Empty

            ' Retrieve all the objects.
            Dim objects As New List(Of XDIFObjectBase)
            For Each category In categories
                Select Case objectType
                    Case XDIFObjectType.Table
                        ' Retrieve all tables in a category.
                        objects.AddRange(category.GetTables)

                    Case XDIFObjectType.UDF
                        ' Retrieve all functions in a category.
                        objects.AddRange(category.GetFunctions)

                    ' Any object type other than Table and UDF loads lists.
                    Case Else
                        ' Retrieve all lists in a category.
                        objects.AddRange(category.GetLists)

                End Select
            Next

            ' Lists are written first, sorted by DisplayName, and receive the object type. All
            ' other objects follow, sorted by Name.
            Dim lists = objects.OfType(Of List)

            ' Retrieve lists xml.
            For Each list In lists.OrderBy(Function(xdf) xdf.ItemOrder).ThenBy(Function(xdf) xdf.DisplayName)
                If list.BeginGroup Then
                    xml &= String.Format("<menuSeparator id='separator{0}' />", Guid.NewGuid)
                End If
                xml &= list(objectType)
            Next

            ' Retrieve all other xdf objects.
            For Each item In objects.Except(lists).OrderBy(Function(xdf) xdf.ItemOrder).ThenBy(Function(xdf) xdf.Name)
                ' Except returns distinct items, so a non-list object returned by two categories
                ' is written once. Lists are not de-duplicated this way.
                If item.BeginGroup Then
                    xml &= String.Format("<menuSeparator id='separator{0}' />", Guid.NewGuid)
                End If
                xml &= item.RibbonButtonXML
            Next


            Return xml

        End Function

    End Module

End Namespace
