Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Manages Insight actions that are currently automating.
    ''' </summary>
    ''' <example>
    ''' <code>
    ''' ' Gets whether to suppress zeroes for automation.
    ''' Dim suppress as Boolean = AutomationTracker.SuppressZerosOnAutomate
    ''' </code>
    ''' </example>
    Public Class AutomationTracker

        ''' <summary>
        ''' Gets or sets the From email address.
        ''' </summary>
        ''' <value>The From email address for Insight.</value>
        ''' <returns>The From email address for Insight.</returns>
        Public Shared Property EmailFromAddress As String
            Get
                ' Every setting here is a defined name in whichever workbook is active at call
                ' time. After switching workbooks, reads return the other workbook's values.
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationEmailFrom")
                Dim result As String = Nothing
                If setting IsNot Nothing Then
                    ' String settings go through NameManager's long-string helpers, and the getter
                    ' and setter must use the same name key.
                    result = NameManager.GetLongString("xdif_AutomationEmailFrom", ExcelProviders.Application.ActiveWorkbook.Names)
                End If
                ' A missing name or a Nothing result reads as an empty string.
                result = If(result, String.Empty)
                Return result
            End Get
            Set(value As String)
                ' Saving always targets the active workbook, the same place the getter reads from.
                NameManager.SaveLongString("xdif_AutomationEmailFrom", value, DataObject.ForceShowNames, ExcelProviders.Application.ActiveWorkbook)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the wokbook email subject line.
        ''' </summary>
        ''' <value>The workbook email subject line.</value>
        ''' <returns>The workbook email subject line.</returns>
        Public Shared Property EmailSubject As String
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationEmailSubject")
                Dim result As String = Nothing
                If setting IsNot Nothing Then
                    result = NameManager.GetLongString("xdif_AutomationEmailSubject", ExcelProviders.Application.ActiveWorkbook.Names)
                End If
                If result Is Nothing Then
                    ' Only a Nothing result falls back to this default. A saved empty subject is
                    ' returned as empty.
                    result = "Automated workbook email from " & AppSettingshelpers.ProductName
                End If
                Return result
            End Get
            Set(value As String)
                NameManager.SaveLongString("xdif_AutomationEmailSubject", value, DataObject.ForceShowNames, ExcelProviders.Application.ActiveWorkbook)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the workbook email body.
        ''' </summary>
        ''' <value>The workbook email body contents.</value>
        ''' <returns>The workbook email body contents.</returns>
        Public Shared Property EmailBody As String
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationEmailBody")
                Dim result As String = Nothing
                If setting IsNot Nothing Then
                    result = NameManager.GetLongString("xdif_AutomationEmailBody", ExcelProviders.Application.ActiveWorkbook.Names)
                End If
                result = If(result, String.Empty)
                Return result
            End Get
            Set(value As String)
                NameManager.SaveLongString("xdif_AutomationEmailBody", value, DataObject.ForceShowNames, ExcelProviders.Application.ActiveWorkbook)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets how to drop formulas during automation.
        ''' </summary>
        ''' <value>The drop mode used during automation.</value>
        ''' <returns>The drop mode used during automation.</returns>
        Public Shared Property DropFormulasOnAutomate As DropMode
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationDropFormulas")
                ' A missing name means DropMode.None.
                Dim mode As DropMode = DropMode.None
                If setting IsNot Nothing Then
                    ' The setter stores the member name from ToString, so DropMode.None is saved
                    ' as "None" and Enum.Parse reads it back. Text that names no DropMode member
                    ' makes Enum.Parse throw ArgumentException, unlike the Boolean settings, which
                    ' fall back to a default.
                    mode = CType([Enum].Parse(mode.GetType, CStr(ExcelProviders.Application.Evaluate(setting.Value))), DropMode)
                End If
                Return mode
            End Get
            Set(value As DropMode)
                ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationDropFormulas", value.ToString, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to remove zero values during automation.
        ''' </summary>
        ''' <value>True to remove zeros during automation; False otherwise.</value>
        ''' <returns>True to remove zeros during automation; False otherwise.</returns>
        Public Shared Property SuppressZerosOnAutomate As Boolean
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationSuppressZeros")
                Dim result As Boolean
                If setting IsNot Nothing Then
                    ' The stored Boolean evaluates back to a Boolean whose text, "True" or
                    ' "False", TryParse accepts. On a failed parse TryParse sets result to False,
                    ' so unreadable values read as False.
                    Boolean.TryParse(ExcelProviders.Application.Evaluate(setting.Value).ToString, result)
                End If
                Return result
            End Get
            Set(value As Boolean)
                ' The Boolean itself is stored as the name's value and read back through Evaluate.
                ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationSuppressZeros", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to create subfolders during automation when a folder does not exist.
        ''' </summary>
        ''' <value>True to create subfolders during automation; False otherwise.</value>
        ''' <returns>True to create subfolders during automation; False otherwise.</returns>
        Public Shared Property CreateFolderStructure As Boolean
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationCreateFolderStructure")
                Dim result As Boolean
                If setting IsNot Nothing Then
                    Boolean.TryParse(ExcelProviders.Application.Evaluate(setting.Value).ToString, result)
                End If
                Return result
            End Get
            Set(value As Boolean)
                ' Same storage and parsing rules as SuppressZerosOnAutomate: a missing or
                ' unreadable value reads as False.
                ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationCreateFolderStructure", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to protect the sheet during automation.
        ''' </summary>
        ''' <value>True to protect the sheet during automation; False otherwise.</value>
        ''' <returns>True to protect the sheet during automation; False otherwise.</returns>
        Public Shared Property ProtectSheets As Boolean
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationProtection")
                Dim result As Boolean
                If setting IsNot Nothing Then
                    Boolean.TryParse(ExcelProviders.Application.Evaluate(setting.Value).ToString, result)
                End If
                Return result
            End Get
            Set(value As Boolean)
                ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationProtection", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to ignore hidden rows when processing functions.
        ''' </summary>
        ''' <value>True to ignore hidden rows during processing; False otherwise.</value>
        ''' <returns>True to ignore hidden rows during processing; False otherwise.</returns>
        Public Shared Property IgnoreHiddenRows As Boolean
            Get
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationIgnoreHiddenRows")
                Dim result As Boolean
                If setting Is Nothing Then
                    ' Unlike the other Boolean settings, a missing or unreadable value here means
                    ' True.
                    result = True
                ElseIf Not Boolean.TryParse(ExcelProviders.Application.Evaluate(setting.Value).ToString, result) Then
                    result = True
                End If
                Return result
            End Get
            Set(value As Boolean)
                ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationIgnoreHiddenRows", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the protection password to be applied to the sheets.
        ''' </summary>
        ''' <value>The password used to protect the sheets.</value>
        ''' <returns>The password used to protect the sheets.</returns>
        Public Shared Property ProtectionPassword As String
            Get
                Dim password As String
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("xdif_AutomationPassword")
                If setting IsNot Nothing Then
                    ' TryCast gives Nothing when the evaluated value is not a String, so callers
                    ' see Nothing both for a missing name and for a non-text value.
                    password = TryCast(ExcelProviders.Application.Evaluate(setting.Value), String)
                Else
                    password = Nothing
                End If
                Return password
            End Get
            Set(value As String)
                ' Nothing or an empty string is ignored, so an existing password cannot be cleared
                ' through this setter.
                If Not String.IsNullOrEmpty(value) Then
                    ExcelProviders.Application.ActiveWorkbook.Names.Add("xdif_AutomationPassword", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether to refresh cells on a protected sheet.
        ''' </summary>
        ''' <value>True to refresh cells on a protected sheet; False otherwise.</value>
        ''' <returns>True to refresh cells on a protected sheet; False otherwise.</returns>
        Public Shared Property RefreshLockedCells As Boolean
            Get
                ' This name has no xdif_ prefix, and the getter and setter must keep using the
                ' same unprefixed key.
                Dim setting As IName = ExcelProviders.Application.ActiveWorkbook.Names("AutomationRefreshLockedCells")
                Dim result As Boolean
                ' A missing or unreadable value reads as False.
                If setting Is Nothing OrElse Not Boolean.TryParse(ExcelProviders.Application.Evaluate(setting.Value).ToString, result) Then
                    result = False
                End If
                Return result
            End Get
            Set(value As Boolean)
                ExcelProviders.Application.ActiveWorkbook.Names.Add("AutomationRefreshLockedCells", value, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether a worksheet is being copied by the system.
        ''' </summary>
        ''' <value>True indicates the worksheet is being copied; False otherwise.</value>
        ''' <returns>True indicates the worksheet is being copied; False otherwise.</returns>
        Public Shared Property IsCopyingWorksheet As Boolean = False

        ''' <summary>
        ''' Gets or sets whether automation is currently running.
        ''' </summary>
        ''' <value>True to indicate automation is running; False otherwise.</value>
        ''' <returns>True to indicate automation is running; False otherwise.</returns>
        Public Shared Property IsAutomating As Boolean = False

    End Class
End Namespace
