''' <summary>Starts the DSWS stand-in once, and opens the database on it as EViews does.</summary>
Module StandIn

    Public Const User As String = "ZBRA001"
    Public Const Password As String = "brabelor"
    Public ReadOnly TokenFile As String = IO.Path.Combine(IO.Path.GetTempPath(), gTOKENFILE)
    Public ReadOnly LogFile As String = IO.Path.Combine(IO.Path.GetTempPath(), gLOGFILE)
    Private server As DSWS.Server

    ''' <summary>A fresh session: no token file, no cached codes.</summary>
    Function Open(prefs As String, Optional userName As String = User, Optional pass As String = Password) As EViewsEdx.IDatabase
        If server Is Nothing Then
            server = New DSWS.Server(AppDomain.CurrentDomain.BaseDirectory, 0)
            server.Start()
        End If
        IO.File.Delete(TokenFile)
        gretCodes = {}
        gretCategories = {}
        Dim manager As New BrabeLorDatabaseManager()
        manager.GetAttributes("EViews13 2023-05-01")
        manager.SetPreferences(prefs)
        Return manager.OpenDb("BrabeLor", EViewsEdx.OpenCreateMode.Open, EViewsEdx.ReadWriteMode.Read, "localhost:" & server.Port, userName, pass)
    End Function

    ''' <summary>Attributes as a name to value table.</summary>
    Function Attributes(attr As Object) As Dictionary(Of String, Object)
        Dim table As New Dictionary(Of String, Object)
        For row As Integer = 0 To UBound(attr, 1)
            table(attr(row, 0)) = attr(row, 1)
        Next
        Return table
    End Function

End Module
