Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' "32-bit" or "64-bit": the process (Excel) the add-in runs in.
        ''' </summary>
        Friend Function GetBitness() As String
            Return If(Environment.Is64BitProcess, "64-bit", "32-bit")
        End Function

    End Class
End Namespace
