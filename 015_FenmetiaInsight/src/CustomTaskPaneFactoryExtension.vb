' Wraps the Excel application that owns an Excel-DNA custom task pane in the add-in's Application
' adapter and returns it as IApplication.
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.ExcelDnaCOMProvider
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Module CustomTaskPaneFactoryExtension
    Public Function GetApplication(ByVal target As CustomTaskPane) As IApplication
        Return New Application(target.Application)
    End Function
End Module
End Namespace
