' Holds the output options for an Insight object: headers, styling, filter, refresh and update
' modes, extra cells above-left and below-right, distinct values and the user-defined name. The
' constructor stores the object type and object, then fills defaults that depend on that type.
' LoadFromWorkbook then overwrites the options with values read through a NameManager. When no
' distinct-values name is stored, the distinct flag is inferred from the object's SQL text
' instead.
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class ArgumentsDialogOptions
	Property UserDefinedName As String
	Property RefreshMode As RefreshUpdateMode

	Property ShowColumnHeaders As Boolean
	Property ApplyDefaultTableStyle As Boolean

	Property AutoFormat As Boolean

	Property UpdateMode As UpdateMode
	Property ApplyExcelFilter As Boolean

	Property AboveLeft As Boolean
	Property AboveLeftCells As Integer

	Property BelowRight As Boolean
	Property BelowRightCells As Integer

	''' <summary>
	''' Nullable, but it is left at the default False when no distinct-values name is stored and
	''' query editing is not possible.
	''' </summary>
	Property DistinctValues As Boolean?

	Public Sub New(objectType As XDIFObjectType, xdifObject As XDIFObjectBase)
		' Public callers always get insightStudioMode set to False.
		Me.New(objectType, xdifObject, insightStudioMode:=False)
	End Sub

	''' <summary>
	''' Friend constructor helps simplify construction for this class
	''' </summary>
	''' <param name="objectType"></param>
	''' <param name="xdifObject"></param>
	''' <param name="insightStudioMode"></param>
	Friend Sub New(objectType As XDIFObjectType, xdifObject As XDIFObjectBase, insightStudioMode As Boolean)

		Me._objectType = objectType
		Me._insightStudioMode = insightStudioMode
		Me._xdifObject = xdifObject

		' initialize parameters
		SetDefaultsValues()

	End Sub

	Public Sub LoadFromWorkbook(nameManager As NameManager)

		' The object type is re-read from the workbook, replacing the constructor's value. Only
		' table-like types load the table style; other types keep the value set at construction.
		_objectType = nameManager.GetObjectType()

		Select Case _objectType
			Case XDIFObjectType.Table, XDIFObjectType.DirectQuery
				Me.ApplyDefaultTableStyle = nameManager.GetApplyDefaultTableStyleParam()
		End Select

		Me.ShowColumnHeaders = nameManager.GetShowColumnHeaders()

		Me.AutoFormat = nameManager.GetAutoFormat

		Me.ApplyExcelFilter = nameManager.GetAutoFilter

		Me.RefreshMode = nameManager.GetRefreshMode

		' Update mode is not read from the workbook. It follows the active sheet's protection, so
		' cells are overwritten rather than shifted on a protected sheet.
		If ExcelProviders.Application.ActiveSheet.ProtectContents Then
			Me.UpdateMode = Insight.UpdateMode.Overwrite
		Else
			Me.UpdateMode = Insight.UpdateMode.ShiftUpDownLeftRight
		End If

		Me.AboveLeft = nameManager.GetAboveLeft()
		Me.AboveLeftCells = nameManager.GetAboveLeftCells()

		Me.BelowRight = nameManager.GetBelowRight()
		Me.BelowRightCells = nameManager.GetBelowRightCells()

		Dim userName As String
		userName = nameManager.GetUserDefinedName()
		' Nothing means no name is stored yet, so a fresh name is generated.
		If userName Is Nothing Then
			userName = nameManager.GetNewUserDefinedName()
		End If

		Dim distinctValuesName As IName
		distinctValuesName = nameManager.GetDistinctValuesName()

		If distinctValuesName Is Nothing Then
			If _xdifObject.IsQueryEditPossible Then
				' evaluate user params in order to find out the connection
				Dim userParams As List(Of IArgument) = nameManager.Application.CreateArgumentCollection(nameManager.GetUserValues())
				' The connection depends on the evaluated user values, so the SQL is resolved for
				' that connection.
				Dim connection As Connection = ConnectionManager.GetConnection(_xdifObject, userParams)
				With _xdifObject.GetSQLQuery(connection)
					' Matches SELECT, then whitespace, then DISTINCT, anywhere in the text and in
					' any case. For example, "select  distinct id" gives True.
					Me.DistinctValues = System.Text.RegularExpressions.Regex.IsMatch(.SQL, "SELECT\s+DISTINCT", RegexOptions.IgnoreCase)
				End With
			End If
		Else
			' The stored value is evaluated by Excel first, and the result text is judged by
			' String_IsTrue.
			Me.DistinctValues = String_IsTrue.IsTrue(Convert.ToString(nameManager.Application.Evaluate(Convert.ToString(distinctValuesName.Value))))
		End If

		Me.UserDefinedName = userName

	End Sub

	''' <summary>
	''' The options of a new object, as the name manager reads them when the workbook holds none:
	''' headers shown, auto format on, default table style for tables, no Excel filter, cells
	''' shifted, and the per-type refresh mode (popups and pivots refresh automatically).
	''' </summary>
	Private Sub SetDefaultsValues()
		Me.UserDefinedName = Nothing
		Me.ShowColumnHeaders = True
		Me.AutoFormat = True
		' Only Table and DirectQuery default to the table style.
		Me.ApplyDefaultTableStyle = (_objectType = XDIFObjectType.Table OrElse _objectType = XDIFObjectType.DirectQuery)
		Me.ApplyExcelFilter = False
		Select Case _objectType
			Case XDIFObjectType.Popup, XDIFObjectType.Pivot, XDIFObjectType.PivotChild
				Me.RefreshMode = RefreshUpdateMode.Automatic
			Case Else
				Me.RefreshMode = RefreshUpdateMode.Manual
		End Select
		Me.UpdateMode = Insight.UpdateMode.ShiftUpDownLeftRight
		Me.AboveLeft = False
		Me.AboveLeftCells = 0
		Me.BelowRight = False
		Me.BelowRightCells = 0
		Me.DistinctValues = False
	End Sub

	''' <summary>
	''' Set at construction. _objectType is replaced by LoadFromWorkbook.
	''' </summary>
	Dim _objectType As XDIFObjectType
	Dim _xdifObject As XDIFObjectBase
	Dim _insightStudioMode As Boolean


End Class
End Namespace
