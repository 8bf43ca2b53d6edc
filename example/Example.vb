''' <summary>
''' Plays EViews' part: loads the extension, restores the saved preferences, opens the database and
''' runs one command. Usage: BrabeLorExample server user password command [args], where command is
''' fetch id [destFreqInfo], attributes id, browse or preferences.
''' </summary>
Module Example

    ''' <summary>
    ''' Kept beside the executable rather than in the working directory, so the preferences command
    ''' and every later run share one file.
    ''' </summary>
    Private ReadOnly prefsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "preferences.txt")

    <STAThread>
    Function Main(args As String()) As Integer
        ' Only the four fixed arguments are checked; fetch or attributes without an id throws on
        ' args(4) and returns 1 from the catch below.
        If args.Length < 4 Then
            Console.WriteLine("usage: BrabeLorExample server user password (fetch id [destFreqInfo] | attributes id | browse | preferences)")
            Return 2
        End If
        Try
            Dim manager As New BrabeLorDatabaseManager()
            ' Called before anything else, as the host does; its result is not used here.
            manager.GetAttributes("EViews13 2023-05-01")
            manager.SetPreferences(If(File.Exists(prefsFile), File.ReadAllText(prefsFile), ""))
            Dim db As EViewsEdx.IDatabase = manager.OpenDb("BrabeLor", EViewsEdx.OpenCreateMode.Open, EViewsEdx.ReadWriteMode.Read, args(0), args(1), args(2))
            Dim attr As Object = Nothing
            Select Case args(3)
                Case "fetch"
                    Dim vals As Object = Nothing, ids As Object = Nothing
                    ' destFreqInfo is empty when not given; when ids comes back Nothing, the rows
                    ' are numbered from 1 instead.
                    db.ReadObject(args(4), If(args.Length > 5, args(5), ""), attr, vals, ids)
                    PrintAttributes(attr)
                    For i As Integer = 0 To UBound(vals)
                        Console.WriteLine(If(ids Is Nothing, CStr(i + 1), ids(i)) & " " & vals(i))
                    Next
                Case "attributes"
                    db.ReadObjectAttributes(args(4), "", attr)
                    PrintAttributes(attr)
                Case "browse"
                    Dim attrNames As String = ""
                    db.SearchByBrowser(Nothing, attrNames)
                    Dim id As String = ""
                    ' SearchByBrowser starts the search; SearchNext then yields one id and its
                    ' attributes per call until it returns False.
                    While db.SearchNext(id, attr)
                        Console.WriteLine(id)
                        PrintAttributes(attr)
                    End While
                Case "preferences"
                    Dim prefs As String = ""
                    ' Preferences are saved only when the call returns True, so SetPreferences
                    ' above loads them on the next run.
                    If manager.ConfigurePreferences(args(0), args(1), args(2), prefs) Then
                        File.WriteAllText(prefsFile, prefs)
                        Console.WriteLine(prefs)
                    Else
                        Console.WriteLine("preferences cancelled")
                    End If
            End Select
            Return 0
        Catch ex As Exception
            ' Bare carriage returns in the message become the console's line break.
            Console.WriteLine(ex.Message.Trim().Replace(vbCr, Environment.NewLine))
            Return 1
        End Try
    End Function

    Private Sub PrintAttributes(attr As Object)
        ' attr is two-dimensional: one row per attribute, with the name in column 0 and the value
        ' in column 1.
        For i As Integer = 0 To UBound(attr, 1)
            Console.WriteLine(attr(i, 0) & ": " & attr(i, 1))
        Next
    End Sub

End Module
