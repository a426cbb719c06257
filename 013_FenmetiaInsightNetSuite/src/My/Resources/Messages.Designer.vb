Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Messages
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Fenmetia.Insight.NetSuite.Messages", GetType(Messages).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Account_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Account_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account id cannot be specified together with account number..
        '''</summary>
        Friend Shared ReadOnly Property Account_Name_Or_Number_Not_Both() As String
            Get
                Return ResourceManager.GetString("Account_Name_Or_Number_Not_Both", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account not found..
        '''</summary>
        Friend Shared ReadOnly Property Account_Not_Found() As String
            Get
                Return ResourceManager.GetString("Account_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account id or number must be specified..
        '''</summary>
        Friend Shared ReadOnly Property Account_Not_Specified() As String
            Get
                Return ResourceManager.GetString("Account_Not_Specified", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Account number not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Account_Number_Not_Found() As String
            Get
                Return ResourceManager.GetString("Account_Number_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Budget category missing. Please specify either a budget category id or number first with the Budget_Category_Id_Or_Number option..
        '''</summary>
        Friend Shared ReadOnly Property Budget_Category_Missing() As String
            Get
                Return ResourceManager.GetString("Budget_Category_Missing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Budget category not found..
        '''</summary>
        Friend Shared ReadOnly Property Budget_Category_Not_Found() As String
            Get
                Return ResourceManager.GetString("Budget_Category_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Budget Search Failed..
        '''</summary>
        Friend Shared ReadOnly Property Budget_Search_Failed() As String
            Get
                Return ResourceManager.GetString("Budget_Search_Failed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Class name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Class_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Class_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Custom record not found..
        '''</summary>
        Friend Shared ReadOnly Property Custom_Record_Not_Found() As String
            Get
                Return ResourceManager.GetString("Custom_Record_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Customer name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Customer_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Customer_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Department name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Department_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Department_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to {1004} Failed to connect to the Suite Talk service..
        '''</summary>
        Friend Shared ReadOnly Property Failed_To_Connect_To_SuiteTalk_Service() As String
            Get
                Return ResourceManager.GetString("Failed_To_Connect_To_SuiteTalk_Service", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Failed to establish budget for upload..
        '''</summary>
        Friend Shared ReadOnly Property Failed_To_Establish_Budget_For_Upload() As String
            Get
                Return ResourceManager.GetString("Failed_To_Establish_Budget_For_Upload", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Failed to update budget..
        '''</summary>
        Friend Shared ReadOnly Property Failed_To_Update_Budget() As String
            Get
                Return ResourceManager.GetString("Failed_To_Update_Budget", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Job name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Job_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Job_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Location name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Location_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Location_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to NetSuite error: {0}.
        '''</summary>
        Friend Shared ReadOnly Property NetSuite_Error() As String
            Get
                Return ResourceManager.GetString("NetSuite_Error", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Netsuite only allows periods when searching for budgets..
        '''</summary>
        Friend Shared ReadOnly Property Netsuite_Only_Allows_Periods() As String
            Get
                Return ResourceManager.GetString("Netsuite_Only_Allows_Periods", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Period not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Period_Not_Found() As String
            Get
                Return ResourceManager.GetString("Period_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Period must be specified..
        '''</summary>
        Friend Shared ReadOnly Property Period_Not_Specified() As String
            Get
                Return ResourceManager.GetString("Period_Not_Specified", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Subsidiary name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property Subsidiary_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("Subsidiary_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Tax Code name not found: &apos;{0}&apos;..
        '''</summary>
        Friend Shared ReadOnly Property TaxCode_Name_Not_Found() As String
            Get
                Return ResourceManager.GetString("TaxCode_Name_Not_Found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve account..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Account() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Account", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve budget categories..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Budget_Categories() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Budget_Categories", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve budget category..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Budget_Category() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Budget_Category", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve class..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Class() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Class", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve customer..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Customer() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Customer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve segment..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_CustomSegment() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_CustomSegment", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve segment value..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_CustomSegmentValue() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_CustomSegmentValue", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve department..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Department() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Department", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve employee..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Employee() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Employee", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve item..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Item() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Item", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve job..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Job() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Job", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve location..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Location() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Location", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve period ({0})..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Period() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Period", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve periods..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Periods() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Periods", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve subsidiary..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_Subsidiary() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_Subsidiary", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve taxaccount..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_TaxAccount() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_TaxAccount", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unable to retrieve taxcode..
        '''</summary>
        Friend Shared ReadOnly Property Unable_To_Retrieve_TaxCode() As String
            Get
                Return ResourceManager.GetString("Unable_To_Retrieve_TaxCode", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
