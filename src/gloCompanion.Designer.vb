<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class gloCompanion
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(gloCompanion))
        Me.WebBrowserGlo = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserGlo
        '
        Me.WebBrowserGlo.AllowNavigation = False
        Me.WebBrowserGlo.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserGlo.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowserGlo.Margin = New System.Windows.Forms.Padding(2)
        Me.WebBrowserGlo.MinimumSize = New System.Drawing.Size(12, 11)
        Me.WebBrowserGlo.Name = "WebBrowserGlo"
        Me.WebBrowserGlo.Size = New System.Drawing.Size(175, 224)
        Me.WebBrowserGlo.TabIndex = 194
        '
        'gloCompanion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(231, 252)
        Me.Controls.Add(Me.WebBrowserGlo)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "gloCompanion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Terminology"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WebBrowserGlo As WebBrowser
End Class
