' Adds stricter validation on top of BudgetUploadSettingsViewModel. Each override only delegates
' to the base member, so values and logic stay the same; what changes is the DataAnnotations
' attributes a validator reads. Accounts and Periods become required, and the detail-without-range
' checks and the OneWorld subsidiary check carry MustBeTrue messages. Both header counts must also
' fall between 1 and 99.
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class BudgetUploadSettingsViewModelStrict
	Inherits BudgetUploadSettingsViewModel

	Public Sub New(application As IApplication)
		MyBase.New(application)
	End Sub

	''' <summary>
	''' Required rejects Nothing and, because empty strings are disallowed by default, empty or
	''' whitespace-only ranges.
	''' </summary>
	<Required(ErrorMessage:="Account range is required.")>
	Public Overrides Property Accounts As String
		Get
			Return MyBase.Accounts
		End Get
		Set(value As String)
			MyBase.Accounts = value
		End Set
	End Property

	''' <summary>
	''' The base returns True when ClassDetail is blank, so this message can apply only when a
	''' detail is chosen with no Classes range.
	''' </summary>
	<MustBeTrue(ErrorMessage:="A detail has been set for Classes, please provide a range.")>
	Public Overrides ReadOnly Property ClassIsRequired As Boolean
		Get
			Return MyBase.ClassIsRequired
		End Get
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Customers, please provide a range.")>
	Public Overrides ReadOnly Property CustomerIsRequired As Boolean
		Get
			Return MyBase.CustomerIsRequired
		End Get
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Projects, please provide a range.")>
	Public Overrides ReadOnly Property JobIsRequired As Boolean
		Get
			Return MyBase.JobIsRequired
		End Get
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Items, please provide a range.")>
	Public Overrides ReadOnly Property ItemIsRequired As Boolean
		Get
			Return MyBase.ItemIsRequired
		End Get
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Departments, please provide a range.")>
	Public Overrides ReadOnly Property DepartmentIsRequired As Boolean
		Get
			Return MyBase.DepartmentIsRequired
		End Get
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Locations, please provide a range.")>
	Public Overrides ReadOnly Property LocationIsRequired As Boolean
		Get
			Return MyBase.LocationIsRequired
		End Get
	End Property

	<Required(ErrorMessage:="Period range is required.")>
	Public Overrides Property Periods As String
		Get
			Return MyBase.Periods
		End Get
		Set(value As String)
			MyBase.Periods = value
		End Set
	End Property

	<MustBeTrue(ErrorMessage:="A detail has been set for Subsidiaries, please provide a range.")>
	Public Overrides ReadOnly Property SubsidiaryIsRequired As Boolean
		Get
			Return MyBase.SubsidiaryIsRequired
		End Get
	End Property

	''' <summary>
	''' The base passes whenever IsOneWorld is False, so this check matters only when IsOneWorld is
	''' True.
	''' </summary>
	<MustBeTrue(ErrorMessage:="Subsidiary range is required.")>
	Public Overrides ReadOnly Property SubsidiaryRequired As Boolean
		Get
			Return MyBase.SubsidiaryRequired
		End Get
	End Property


	''' <summary>
	''' Fails when no field, fixed or custom, has a detail of Column Headers; for example, leaving
	''' all details blank gives 0.
	''' </summary>
	<Range(1, 99, ErrorMessage:="Please ensure there is at least 1 field with a detail of 'Column Headers'.")>
	Public Overrides ReadOnly Property TotalColumnHeaders As Integer
		Get
			Return MyBase.TotalColumnHeaders
		End Get
	End Property

	<Range(1, 99, ErrorMessage:="Please ensure there is at least 1 field with a detail of 'Row Headers'.")>
	Public Overrides ReadOnly Property TotalRowHeaders As Integer
		Get
			Return MyBase.TotalRowHeaders
		End Get
	End Property


End Class
