<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DatastreamSeriesPicker
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Friend WithEvents WebViewBrowser1 As Microsoft.Web.WebView2.WinForms.WebView2

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.WebViewBrowser1 = New Microsoft.Web.WebView2.WinForms.WebView2()
        CType(Me.WebViewBrowser1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WebViewBrowser1
        '
        Me.WebViewBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebViewBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebViewBrowser1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.WebViewBrowser1.MinimumSize = New System.Drawing.Size(15, 16)
        Me.WebViewBrowser1.AllowExternalDrop = True
        Me.WebViewBrowser1.CreationProperties = Nothing
        Me.WebViewBrowser1.DefaultBackgroundColor = System.Drawing.Color.White
        Me.WebViewBrowser1.Location = New System.Drawing.Point(428, 131)
        Me.WebViewBrowser1.Name = "WebViewBrowser1"
        Me.WebViewBrowser1.Size = New System.Drawing.Size(1017, 509)
        Me.WebViewBrowser1.TabIndex = 0
        Me.WebViewBrowser1.ZoomFactor = 1.0R
        '
        'DatastreamSeriesPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1017, 509)
        Me.Controls.Add(Me.WebViewBrowser1)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "DatastreamSeriesPicker"
        Me.Text = "BrabeLor Series Picker"
        CType(Me.WebViewBrowser1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
