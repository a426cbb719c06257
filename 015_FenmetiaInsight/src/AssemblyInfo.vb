Imports System.Reflection

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Build facts of the add-in's assembly that About and ApplicationInfo show: how many days a
    ''' build runs before it expires (none for a release build), and the edition suffix of the
    ''' product description.
    ''' </summary>
    Friend NotInheritable Class AssemblyInfo

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The days from the build date a build runs, from the assembly's "ExpiryDays" metadata;
        ''' Nothing when the build does not expire.
        ''' </summary>
        Friend Shared Function ExpiryDays(info As ApplicationServices.AssemblyInfo) As Integer?
            Dim value = GetMetadata("ExpiryDays")
            Dim days As Integer
            If Integer.TryParse(value, days) Then Return days
            Return Nothing
        End Function

        ''' <summary>
        ''' What the product description adds to the product name (e.g. " Developer Edition"), or "".
        ''' </summary>
        Friend Shared Function ProductDescSuffix(info As ApplicationServices.AssemblyInfo) As String
            Dim description = If(info.Description, String.Empty)
            Dim product = If(info.ProductName, String.Empty)
            If product.Length > 0 AndAlso description.StartsWith(product, StringComparison.OrdinalIgnoreCase) Then
                Return description.Substring(product.Length)
            End If
            Return String.Empty
        End Function

        Private Shared Function GetMetadata(key As String) As String
            Return GetType(AssemblyInfo).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().
                Where(Function(a) a.Key = key).Select(Function(a) a.Value).FirstOrDefault()
        End Function

    End Class
End Namespace
