Namespace My
    ''' <summary>
    ''' The program's own members that fmMain reads from My.Application.
    ''' </summary>
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The program name and version that the window and the log show.
        ''' </summary>
        Public ReadOnly Property VersionID As String
            Get
                Return Info.AssemblyName & " V" & Info.Version.ToString
            End Get
        End Property

        ''' <summary>
        ''' The file WriteLog appends the service's lines to: the log file InitGlobal set.
        ''' </summary>
        Public ReadOnly Property LogFile As String
            Get
                Return gLOGFile
            End Get
        End Property

        ''' <summary>
        ''' The customer code, ini [PARAM] CustApp.
        ''' </summary>
        Public ReadOnly Property CustApp As String
            Get
                Return getIni("PARAM", "CustApp")
            End Get
        End Property
    End Class
End Namespace
