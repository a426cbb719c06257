' Declares the contract for working with the workbook names behind a budget upload. It covers
' deleting one name, several names or whole groups of upload names. It also resolves a name to an
' address, range or detail text, and saves or loads upload settings and ranges. Each budget
' dimension gets its own Address, Range and Detail lookup taking a worksheet. These mirror the
' general GetAddress, GetRange and GetDetail, which take the name as a string.
Option Explicit On

Imports Fenmetia.Insight.Interfaces.Excel

Friend Interface IBudgetImportNameManager

    Function DeleteName(ByVal name As String) As Boolean
    Function DeleteNames(ByVal names As IEnumerable(Of String)) As Boolean
    Function DeleteBudgetUploadSettingNames() As Boolean
    Function DeleteBudgetUploadNames() As Boolean

    ''' <summary>
    ''' GetAddress has two overloads: one reads an IName object directly, and the other looks a name
    ''' up by string on a given worksheet.
    ''' </summary>
    Function GetAddress(ByVal name As IName) As String
    Function GetValueString(ByVal name As IName) As String

    Function GetAddress(ByVal worksheet As IWorksheet, ByVal name As String) As String
    Function GetRange(ByVal worksheet As IWorksheet, ByVal name As String) As IRange
    Function GetDetail(ByVal worksheet As IWorksheet, ByVal name As String) As String

    ''' <summary>
    ''' Answers per worksheet, in the same way IsAccountCode on IBudgetUploadSheetValues marks
    ''' whether account codes or account names are written.
    ''' </summary>
    Function GetIsAccountCode(ByVal worksheet As IWorksheet) As Boolean

    Function GetPeriodAddress(ByVal worksheet As IWorksheet) As String
    Function GetPeriodRange(ByVal worksheet As IWorksheet) As IRange

    Function GetPeriodDetail(ByVal worksheet As IWorksheet) As String

    Function GetAccountAddress(ByVal worksheet As IWorksheet) As String
    Function GetAccountRange(ByVal worksheet As IWorksheet) As IRange


    ''' <summary>
    ''' The account lookup is named GetAccountDetails in the plural, unlike the singular Detail
    ''' lookups of the other dimensions, so callers must use this spelling.
    ''' </summary>
    Function GetAccountDetails(ByVal worksheet As IWorksheet) As String

    Function GetClassAddress(ByVal worksheet As IWorksheet) As String
    Function GetClassRange(ByVal worksheet As IWorksheet) As IRange

    Function GetClassDetail(ByVal worksheet As IWorksheet) As String

    Function GetCustomerAddress(ByVal worksheet As IWorksheet) As String
    Function GetCustomerRange(ByVal worksheet As IWorksheet) As IRange

    Function GetCustomerDetail(ByVal worksheet As IWorksheet) As String

    Function GetJobAddress(ByVal worksheet As IWorksheet) As String
    Function GetJobRange(ByVal worksheet As IWorksheet) As IRange

    Function GetJobDetail(ByVal worksheet As IWorksheet) As String

    Function GetCategoryAddress(ByVal worksheet As IWorksheet) As String
    Function GetCategoryRange(ByVal worksheet As IWorksheet) As IRange

    Function GetCategoryDetail(ByVal worksheet As IWorksheet) As String

    Function GetDepartmentAddress(ByVal worksheet As IWorksheet) As String
    Function GetDepartmentRange(ByVal worksheet As IWorksheet) As IRange

    Function GetDepartmentDetail(ByVal worksheet As IWorksheet) As String

    Function GetLocationAddress(ByVal worksheet As IWorksheet) As String
    Function GetLocationRange(ByVal worksheet As IWorksheet) As IRange

    Function GetLocationDetail(ByVal worksheet As IWorksheet) As String

    Function GetSubsidiaryAddress(ByVal worksheet As IWorksheet) As String
    Function GetSubsidiaryRange(ByVal worksheet As IWorksheet) As IRange
    Function GetSubsidiaryDetail(ByVal worksheet As IWorksheet) As String

    Function GetItemAddress(ByVal worksheet As IWorksheet) As String
    Function GetItemRange(ByVal worksheet As IWorksheet) As IRange
    Function GetItemDetail(ByVal worksheet As IWorksheet) As String

    ''' <summary>
    ''' Save and Load take a whole IBudgetUpload, while the sheet-settings pair works on one
    ''' IBudgetUploadSheetSettings. There, Load also takes the worksheet to read from.
    ''' </summary>
    Sub Save(ByVal budgetUpload As IBudgetUpload)
    Sub Load(ByVal budgetUpload As IBudgetUpload)

    Sub SaveBudgetUploadSheetSettings(ByVal budgetUploadSettings As IBudgetUploadSheetSettings)
    Sub LoadBudgetUploadSheetSettings(ByVal worksheet As IWorksheet, ByVal budgetUploadSettings As IBudgetUploadSheetSettings)

    ''' <summary>
    ''' Fills an IBudgetRanges supplied by the caller for one worksheet instead of returning a new
    ''' one, so the caller creates and owns that object.
    ''' </summary>
    Sub LoadBudgetRanges(ByVal worksheet As IWorksheet, ByVal budgetRanges As IBudgetRanges)

End Interface
