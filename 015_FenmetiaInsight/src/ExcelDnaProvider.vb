Imports ExcelDna.Integration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight.ExcelDnaProvider
    ''' <summary>
    ''' The provider the add-in's functions use while Excel calculates (ExcelProviders.
    ''' ThreadSafeApplication): the Excel that Excel-DNA hands over, telling the function wizard
    ''' and Excel-DNA's error values as Excel-DNA sees them.
    ''' </summary>
    Public Class Application
        Inherits ExcelDnaCOMProvider.Application
        Implements IApplication

        Public Sub New()
            MyBase.New(ExcelDnaUtil.Application, True)
        End Sub

        Public Shadows Function IsInFunctionWizard() As Boolean Implements IApplication.IsInFunctionWizard
            Return ExcelDnaUtil.IsInFunctionWizard
        End Function

        Public Shadows Function IsError(errorObject As Object) As Boolean Implements IApplication.IsError
            Return TypeOf errorObject Is ExcelError OrElse MyBase.IsError(errorObject)
        End Function

    End Class
End Namespace
