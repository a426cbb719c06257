''' <summary>The version of this program, which the licence session reports.</summary>
Friend Module ApplicationInformation

    Friend ReadOnly Property ApplicationVersion As Version
        Get
            Return GetType(ApplicationInformation).Assembly.GetName().Version
        End Get
    End Property

End Module
