''' <summary>
''' Edits shared preferences. On load it fills the category list from the keys of gSeriesCategory,
''' reselects gCategory by exact text match when it is non-empty, and shows gSilent and the build
''' version. Set writes the checkbox state back to gSilent and closes with OK, while Cancel closes
''' without changing anything.
''' </summary>
Public Class DatastreamPreferences

    Private Sub cmdSetPrefs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetPrefs.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        gSilent = chkSilent.Checked
        Me.Close()
    End Sub

    Private Sub DatastreamPreferences_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' populate the category list box
        For Each kvp As KeyValuePair(Of String, Integer) In gSeriesCategory
            cmbCategory.Items.Add(kvp.Key)
        Next

        If gCategory <> "" Then
            ' if this is after the first load, select the relevant value
            cmbCategory.SelectedIndex = cmbCategory.FindStringExact(gCategory)
        End If

        chkSilent.Checked = gSilent

        lblBuild.Text = "BrabeLor Version: " & gBrabeLorVersion

    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
