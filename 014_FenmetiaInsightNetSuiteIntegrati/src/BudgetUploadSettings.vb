''' <summary>
''' Holds the layout settings for a budget upload sheet: a selection string for each standard
''' segment (accounts, classes, customers and so on), a matching Detail string that says where that
''' segment is placed, and any custom segment definitions. The two read-only totals count how many
''' segments are placed as "Column Headers" or as "Row Headers". Both totals go through GetTotal and
''' are recomputed on every read, so they always follow the current property values.
''' </summary>
Public NotInheritable Class BudgetUploadSettings
    Implements IBudgetUploadSheetSettings

    ''' <summary>
    ''' A Detail property affects the totals only when it equals "Column Headers" or "Row Headers";
    ''' any other text, or Nothing, is counted by neither total.
    ''' </summary>
    Public Property AccountDetail As String Implements IBudgetUploadSheetSettings.AccountDetail
    Public Property Accounts As String Implements IBudgetUploadSheetSettings.Accounts
    Public Property BudgetCategory As String Implements IBudgetUploadSheetSettings.BudgetCategory
    Public Property CategoryDetail As String Implements IBudgetUploadSheetSettings.CategoryDetail
    Public Property ClassDetail As String Implements IBudgetUploadSheetSettings.ClassDetail
    Public Property Classes As String Implements IBudgetUploadSheetSettings.Classes
    Public Property CustomerDetail As String Implements IBudgetUploadSheetSettings.CustomerDetail
    Public Property Customers As String Implements IBudgetUploadSheetSettings.Customers
    Public Property DepartmentDetail As String Implements IBudgetUploadSheetSettings.DepartmentDetail
    Public Property Departments As String Implements IBudgetUploadSheetSettings.Departments
    Public Property IsAccountCode As Boolean Implements IBudgetUploadSheetSettings.IsAccountCode
    Public Property Jobs As String Implements IBudgetUploadSheetSettings.Jobs
    Public Property JobDetail As String Implements IBudgetUploadSheetSettings.JobDetail
    Public Property LocationDetail As String Implements IBudgetUploadSheetSettings.LocationDetail
    Public Property Locations As String Implements IBudgetUploadSheetSettings.Locations
    Public Property PeriodDetail As String Implements IBudgetUploadSheetSettings.PeriodDetail
    Public Property Periods As String Implements IBudgetUploadSheetSettings.Periods
    Public Property Subsidiaries As String Implements IBudgetUploadSheetSettings.Subsidiaries
    Public Property SubsidiaryDetail As String Implements IBudgetUploadSheetSettings.SubsidiaryDetail
    Public Property Items As String Implements IBudgetUploadSheetSettings.Items
    Public Property ItemDetail As String Implements IBudgetUploadSheetSettings.ItemDetail
    Public Property CustomSegments As IEnumerable(Of IBudgetUploadFieldDefinition) Implements IBudgetUploadSheetSettings.CustomSegments

    ''' <summary>
    ''' For example, if AccountDetail and PeriodDetail are "Column Headers" and one custom segment
    ''' also has that Detail, this returns 3.
    ''' </summary>
    Public ReadOnly Property TotalColumnHeaders As Integer Implements IBudgetUploadSheetSettings.TotalColumnHeaders
        Get
            Return GetTotal("Column Headers")
        End Get
    End Property

    Public ReadOnly Property TotalRowHeaders As Integer Implements IBudgetUploadSheetSettings.TotalRowHeaders
        Get
            Return GetTotal("Row Headers")
        End Get
    End Property

    ''' <summary>
    ''' Checks the ten built-in Detail properties and then each custom segment's Detail against the
    ''' match text, adding one for each that matches. The result is between 0 and ten plus the
    ''' number of custom segments.
    ''' </summary>
    Private Function GetTotal(match As String)
        Dim totalFields As Integer = 0

        If AccountDetail = match Then
            totalFields += 1
        End If

        If CategoryDetail = match Then
            totalFields += 1
        End If

        If ClassDetail = match Then
            totalFields += 1
        End If

        If CustomerDetail = match Then
            totalFields += 1
        End If

        If DepartmentDetail = match Then
            totalFields += 1
        End If

        If LocationDetail = match Then
            totalFields += 1
        End If

        If PeriodDetail = match Then
            totalFields += 1
        End If

        If SubsidiaryDetail = match Then
            totalFields += 1
        End If


        If JobDetail = match Then
            totalFields += 1
        End If

        If ItemDetail = match Then
            totalFields += 1
        End If

        ' CustomSegments must be set before either total is read, even if only to an empty
        ' sequence, because this loop enumerates it.
        For Each s In CustomSegments
            If s.Detail = match Then
                totalFields += 1
            End If
        Next

        Return totalFields
    End Function

End Class
