''' <summary>
''' Handles the login dialog: the Login click rejects an empty ID or password, trims the first three
''' characters when the ID contains "ds:" in any case (so DS:ABC123 becomes ABC123), and stores both
''' values in the shared gUID and gPASS before calling get_rest_token. Only the exact reply "OK"
''' closes the dialog with an OK result. Any other reply is logged, then searched for known codes
''' that map to friendlier messages, falling back to showing the raw reply. Cancel writes
''' "cancelled" into the shared gToken and closes with a Cancel result, so callers can check either
''' value. LogToFile records entry and exit under one label.
''' </summary>
Friend Class DSWSLogin

    Private Sub cmdLogin_BackgroundImageChanged(sender As System.Object, e As System.EventArgs) Handles cmdLogin.BackgroundImageChanged

    End Sub

    Private Sub cmdLogin_Click(sender As System.Object, e As System.EventArgs) Handles cmdLogin.Click
        Dim methodName = "login dialog"
        LogToFile(methodName, "Entry")
        If txtDSID.Text = "" Then
            alertUser("Please enter a Datastream ID")
            LogToFile(methodName, "Please enter a Datastream ID")
        ElseIf txtDSPWD.Text = "" Then
            alertUser("Please enter a password")
            LogToFile(methodName, "Please enter a password")
        Else
            Dim loginout As String
            ' get rid of "ds:" prefix if necessary
            If InStr(txtDSID.Text.ToLower, "ds:") <> 0 Then
                txtDSID.Text = Mid(txtDSID.Text, 4)
                LogToFile(methodName, "Datastream DWE ID provided")
            End If
            gUID = txtDSID.Text
            gPASS = txtDSPWD.Text

            ' ask for token
            loginout = get_rest_token(gUID, gPASS)

            If loginout = "OK" Then
                LogToFile(methodName, "Token request successful")
                DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                LogToFile(methodName, "Token request failure: " & loginout)
                If InStr(loginout, "WSD") <> 0 Then
                    alertUser("This service requires a valid Datastream Child ID")
                ElseIf InStr(loginout, "ACF01012") <> 0 Then
                    alertUser("The password entered does not match the Datastream ID provided")
                ElseIf InStr(loginout, "ACF01004") <> 0 Then
                    alertUser("The Datastream ID provided is not recognised")
                Else
                    alertUser(loginout)
                End If
            End If
        End If
        LogToFile(methodName, "Exit")
    End Sub


    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        gToken = "cancelled"
        LogToFile("login dialog", "dialog cancel selected")
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
