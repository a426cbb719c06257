Namespace My.Resources

    ''' <summary>
    ''' The add-in's resources (My/Resources.resx): the chart dialog's icon and its messages.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Fenmetia.Insight.Charts.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        ''' <summary>The picture at the top of the CreateChart dialog.</summary>
        Friend ReadOnly Property ChartIcon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ChartIcon", Culture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>Shown when no sort sequence is chosen for a chart.</summary>
        Friend ReadOnly Property MissingSortMethodErrorMsg() As String
            Get
                Return ResourceManager.GetString("MissingSortMethodErrorMsg", Culture)
            End Get
        End Property

    End Module

End Namespace
