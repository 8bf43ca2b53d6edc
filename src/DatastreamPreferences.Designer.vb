<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatastreamPreferences
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbCategory = New System.Windows.Forms.ComboBox()
        Me.cmdSetPrefs = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkSilent = New System.Windows.Forms.CheckBox()
        Me.lblBuild = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 29)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(157, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Default Series Lookup Category"
        '
        'cmbCategory
        '
        Me.cmbCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCategory.FormattingEnabled = True
        Me.cmbCategory.Location = New System.Drawing.Point(193, 29)
        Me.cmbCategory.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.cmbCategory.Name = "cmbCategory"
        Me.cmbCategory.Size = New System.Drawing.Size(174, 21)
        Me.cmbCategory.TabIndex = 3
        '
        'cmdSetPrefs
        '
        Me.cmdSetPrefs.Location = New System.Drawing.Point(288, 95)
        Me.cmdSetPrefs.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.cmdSetPrefs.Name = "cmdSetPrefs"
        Me.cmdSetPrefs.Size = New System.Drawing.Size(79, 27)
        Me.cmdSetPrefs.TabIndex = 4
        Me.cmdSetPrefs.Text = "OK"
        Me.cmdSetPrefs.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(193, 95)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(79, 27)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 62)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Suppress Datastream Messages"
        '
        'chkSilent
        '
        Me.chkSilent.AutoSize = True
        Me.chkSilent.Location = New System.Drawing.Point(353, 62)
        Me.chkSilent.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.chkSilent.Name = "chkSilent"
        Me.chkSilent.Size = New System.Drawing.Size(15, 14)
        Me.chkSilent.TabIndex = 7
        Me.chkSilent.UseVisualStyleBackColor = True
        '
        'lblBuild
        '
        Me.lblBuild.AutoSize = True
        Me.lblBuild.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBuild.Location = New System.Drawing.Point(2, 140)
        Me.lblBuild.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBuild.Name = "lblBuild"
        Me.lblBuild.Size = New System.Drawing.Size(17, 9)
        Me.lblBuild.TabIndex = 8
        Me.lblBuild.Text = "vvv"
        '
        'DatastreamPreferences
        '
        Me.AcceptButton = Me.cmdSetPrefs
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(401, 152)
        Me.Controls.Add(Me.lblBuild)
        Me.Controls.Add(Me.chkSilent)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSetPrefs)
        Me.Controls.Add(Me.cmbCategory)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.Name = "DatastreamPreferences"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "BrabeLor Preferences"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbCategory As System.Windows.Forms.ComboBox
    Friend WithEvents cmdSetPrefs As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkSilent As System.Windows.Forms.CheckBox
    Friend WithEvents lblBuild As System.Windows.Forms.Label
End Class
