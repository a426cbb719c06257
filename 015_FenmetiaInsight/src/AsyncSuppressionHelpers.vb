' Applies zero suppression to a range once the add-in is idle. The application and worksheet
' overloads resolve the zero-suppression range, clone it, and pass it to the range overload. That
' overload trims the range to the used area and turns it into an address string. It then waits
' until no query, data-engine work or refresh is running and the rangeContainsNA check on that
' address returns False. Suppress then queues SuppressRange as an Excel macro. ReApplySuppression
' unsuppresses first and then schedules suppression again.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Threading
Imports ExcelDna.Integration

Namespace Fenmetia.Insight

    Public Class AsyncSuppressionHelpers

        ''' <summary>
        ''' Suppresses the range async.
        ''' </summary>
        ''' <param name="application">The application.</param>
        Public Shared Sub SuppressRangeAsync(application As Interfaces.Excel.IApplication)
            If application Is Nothing Then Throw New ArgumentNullException("application")
            ' The clone is disposed when the Using block ends, right after the range overload
            ' returns. The deferred work only captures the address string and the dispatcher, so
            ' that disposal does not affect it.
            Using range As IRange = NameManager.GetResolvedZeroSuppresion(application).Clone()
                SuppressRangeAsync(range)
            End Using
        End Sub

        ''' <summary>
        ''' Suppresses the range async.
        ''' </summary>
        ''' <param name="worksheet">The worksheet.</param>
        Public Shared Sub SuppressRangeAsync(worksheet As Interfaces.Excel.IWorksheet)
            If worksheet Is Nothing Then Throw New ArgumentNullException("worksheet")
            Using range As IRange = NameManager.GetResolvedZeroSuppresion(worksheet).Clone()
                SuppressRangeAsync(range)
            End Using
        End Sub


        Public Shared Sub SuppressRangeAsync(range As IRange)
            If range Is Nothing Then Throw New ArgumentNullException("range")
            ' Limiting the range to the used range skips empty sheet areas. If the two ranges do
            ' not overlap, Intersect gives Nothing and nothing is scheduled.
            Dim rangeIntersect As IRange = range.Application.Intersect(range, range.Worksheet.UsedRange)
            If rangeIntersect Is Nothing Then Return
            ' Each area becomes an absolute external address, and the areas are joined by commas.
            ' Later callbacks can then resolve the range from text alone, through a fresh
            ' application wrapper.
            Dim address = String.Join(",", rangeIntersect.Areas.Select(Function(area) area.Address(True, True, external:=True)))
            ' This is the calling thread's dispatcher. The NA check is marshalled back to it with
            ' InvokeAndWait.
            Dim dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher

            ' The continuation is attached with OnlyOnRanToCompletion, so Suppress is not called
            ' if the task returned by WaitFor faults or is cancelled.
            ThreadUtil.WaitFor(Function()
                                   Return Not QueryExecuter.QueriesExecuting AndAlso Not Globals.DataEngine.IsBusy AndAlso Not RefreshHelpers.IsRefreshing AndAlso Not RefreshTracker.IsWorkbookRefreshing
                               End Function,
                               Function()
                                   Return dispatcher.InvokeAndWait(Function()
                                                                ' A new wrapper is created and disposed on each
                                                                ' check.
                                                                Using application As New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)
                                                                    Return Not SuppressionHelpers.rangeContainsNA(address, application)
                                                                End Using
                                                            End Function)
                               End Function).ContinueWith(Sub(t)
                                                              Suppress(address)
                                                          End Sub, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion)

        End Sub

        Public Shared Sub ReApplySuppression()
            ' Unsuppress runs synchronously, but re-suppression is only scheduled. When this
            ' method returns, the cells are still unsuppressed.
            SuppressionHelpers.Unsuppress(ExcelProviders.Application)
            SuppressRangeAsync(ExcelProviders.Application)
        End Sub


        Private Shared Sub Suppress(address As String)
            ' QueueAsMacro runs the body later on Excel's main thread in macro context. Exceptions
            ' are traced rather than propagated, because nothing awaits this work.
            ExcelAsyncUtil.QueueAsMacro(
                            Sub()
                                Using application As New ExcelDnaCOMProvider.Application(ExcelDnaUtil.Application)
                                    Try
                                        SuppressionHelpers.SuppressRange(address, application)
                                    Catch ex As Exception
                                        Trace.WriteLine($"Failed to Suppress {address} {ex.Message}")
                                    End Try
                                End Using
                            End Sub)
        End Sub
    End Class
End Namespace
