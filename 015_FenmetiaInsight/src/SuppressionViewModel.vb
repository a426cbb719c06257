' Edits the active sheet's zero-suppression settings, which are stored as defined names on the
' worksheet. LoadFromWorksheet reads the ranges, flags and trigger names through NameManager into
' plain properties. PersistToWorksheet deletes the old names and writes the current property
' values back as new names, then hands the workbook and sheet to TriggerHelper. The property
' setters only store values and raise no PropertyChanged event.
Imports System.ComponentModel
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class SuppressionViewModel
    Implements ISuppressionViewModel

    Private _SuppressOnRefresh As Boolean
    Private _SuppressOnTriggers As Boolean
    Private _SuppressionRange As IRange
    Private _TriggerRanges As ICollection(Of IRange)
    Private _ExcludeRange As IRange

    Public Event PropertyChanged As PropertyChangedEventHandler Implements ISuppressionViewModel.PropertyChanged

    Public Sub New()
        ' Starting with an empty list lets LoadFromWorksheet add trigger ranges without a null
        ' check.
        Me.TriggerRanges = New List(Of IRange)
    End Sub

    Public Sub LoadFromWorksheet() Implements ISuppressionViewModel.LoadFromWorksheet
        Me.SuppressionRange = NameManager.GetZeroSuppresion(ExcelProviders.Application)
        Me.ExcludeRange = NameManager.GetExcludeZeroSuppression(ExcelProviders.Application)
        Me.SuppressionOnRefresh = NameManager.GetZeroSuppressionOnRefresh(ExcelProviders.Application)
        Me.SuppressionOnTriggers = NameManager.GetZeroSuppressionOnTriggers(ExcelProviders.Application)

        ' Trigger names come from the active sheet, and names whose RefersToRange is Nothing are
        ' skipped. The found ranges are appended to whatever TriggerRanges already holds.
        Dim triggerRanges As List(Of IName) = NameManager.GetZeroSuppressionTriggerNames(ExcelProviders.Application.ActiveSheet)
        For Each trigger As IName In triggerRanges
            Dim triggerRange As IRange = trigger.RefersToRange
            If triggerRange Is Nothing = False Then
                Me.TriggerRanges.Add(triggerRange)
            End If
        Next

    End Sub

    Public Sub PersistToWorksheet() Implements ISuppressionViewModel.PersistToWorksheet
        Dim sheet As IWorksheet = ExcelProviders.Application.ActiveSheet
        ' Every suppression-related name is removed first, including each trigger name currently
        ' on the sheet, so a trigger dropped in the view leaves no name behind. Names deleted here
        ' but not re-added below, such as SuppressColumns, are absent after a save.
        NameManager.DeleteName(sheet, "REP7CR")
        NameManager.DeleteName(sheet, "SuppressionExclude")
        NameManager.DeleteName(sheet, "SuppressRows")
        NameManager.DeleteName(sheet, "SuppressColumns")
        NameManager.DeleteName(sheet, "SuppressionOnTriggers")
        For Each triggerName As IName In NameManager.GetZeroSuppressionTriggerNames(sheet)
            NameManager.DeleteName(sheet, triggerName.Name)
        Next
        NameManager.DeleteName(sheet, "REP7CER")
        NameManager.DeleteName(sheet, "REP7CEC")
        NameManager.DeleteName(sheet, "REP7EXTRANGE")

        ' A range that is Nothing is left undefined, so clearing a range in the view removes its
        ' name.
        If Me.SuppressionRange Is Nothing = False Then
            ExcelProviders.Application.ActiveSheet.Names.Add("REP7CR", Me.SuppressionRange)
        End If

        If Me.ExcludeRange Is Nothing = False Then
            ExcelProviders.Application.ActiveSheet.Names.Add("SuppressionExclude", Me.ExcludeRange)
        End If

        ' SuppressRows is written as True on every save, whatever the properties hold.
        sheet.Names.Add("SuppressRows", (True))

        ' Both flags are stored as Boolean name values rather than as ranges.
        ExcelProviders.Application.ActiveSheet.Names.Add("SuppressionOnTriggers", (Me.SuppressionOnTriggers))
        ExcelProviders.Application.ActiveSheet.Names.Add("SuppressionRefresh", (Me.SuppressionOnRefresh))

        ' Triggers are numbered from 1 with three-digit padding, so the first is
        ' SuppressionTrigger001 and the twelfth SuppressionTrigger012. Numbering follows the
        ' collection's enumeration order.
        Dim i As Integer = 1
        For Each trigger As IRange In Me.TriggerRanges
            ExcelProviders.Application.ActiveSheet.Names.Add("SuppressionTrigger" & i.ToString("000"), trigger)
            i = i + 1
        Next

        ' Called last, after this sheet's names have been rewritten.
        TriggerHelper.AddOrUpdateSuppressionTriggers(ExcelProviders.Application.ActiveWorkbook, ExcelProviders.Application.ActiveSheet)

    End Sub

    Public Property SuppressionOnRefresh As Boolean Implements ISuppressionViewModel.SuppressionOnRefresh
        Get
            Return _SuppressOnRefresh
        End Get
        Set(value As Boolean)
            _SuppressOnRefresh = value
        End Set
    End Property

    Public Property SuppressionOnTriggers As Boolean Implements ISuppressionViewModel.SuppressionOnTriggers
        Get
            Return _SuppressOnTriggers
        End Get
        Set(value As Boolean)
            _SuppressOnTriggers = value
        End Set
    End Property

    Public Property SuppressionRange As IRange Implements ISuppressionViewModel.SuppressionRange
        Get
            Return _SuppressionRange
        End Get
        Set(value As IRange)
            _SuppressionRange = value
        End Set
    End Property

    Public Property TriggerRanges As ICollection(Of IRange) Implements ISuppressionViewModel.TriggerRanges
        Get
            Return _TriggerRanges
        End Get
        Set(value As ICollection(Of IRange))
            _TriggerRanges = value
        End Set
    End Property

    Public Property ExcludeRange As IRange Implements ISuppressionViewModel.ExcludeRange
        Get
            Return _ExcludeRange
        End Get
        Set(value As IRange)
            _ExcludeRange = value
        End Set
    End Property

End Class
End Namespace
