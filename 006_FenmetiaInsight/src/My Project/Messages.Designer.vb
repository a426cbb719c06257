Namespace My.Resources

    ''' <summary>The strings of Messages.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Messages

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Fenmetia.Insight.Messages", GetType(Messages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        ''' <summary>The connection file could not be loaded ({0}: the program's name).</summary>
        Friend ReadOnly Property Error_Loading_Cannot_Load_Connection_File() As String
            Get
                Return ResourceManager.GetString("Error_Loading_Cannot_Load_Connection_File", Culture)
            End Get
        End Property

        ''' <summary>The prompt's caption ({0}: the connection number).</summary>
        Friend ReadOnly Property Please_Enter_Credentials() As String
            Get
                Return ResourceManager.GetString("Please_Enter_Credentials", Culture)
            End Get
        End Property
    End Module
End Namespace
