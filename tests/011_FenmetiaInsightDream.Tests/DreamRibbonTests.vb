Imports System.Xml.Linq

''' <summary>The Accounts ribbon: Office calls back, by name, the methods its XML names.</summary>
<Collection("Dream")>
Public Class DreamRibbonTests

    <Fact>
    Public Sub RibbonXml_NamesOnlyCallbacksTheRibbonHas()
        TestSetup.Application.Workbooks.Add()
        ' Parses the ribbon XML that GetCustomUI gives for the workbook ribbon.
        Dim xml = XDocument.Parse(New DreamRibbon().GetCustomUI("Microsoft.Excel.Workbook"))
        ' Collects the values of every onLoad, onAction and getVisible attribute, each name once.
        Dim callbacks = xml.Descendants().SelectMany(Function(e) e.Attributes()).
            Where(Function(a) {"onLoad", "onAction", "getVisible"}.Contains(a.Name.LocalName)).Select(Function(a) a.Value).Distinct().ToList()

        Assert.Contains("IndexMaintenanceButton_Action", callbacks)
        ' GetMethod with only a name finds public methods, so each callback must be a public
        ' method of DreamRibbon. Office looks the methods up by these names.
        Assert.All(callbacks, Sub(name) Assert.NotNull(GetType(DreamRibbon).GetMethod(name)))
    End Sub

End Class
