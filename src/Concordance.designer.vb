<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Concordance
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Concordance))
        Me.WebBrowserSource = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserSource
        '
        Me.WebBrowserSource.AllowNavigation = False
        Me.WebBrowserSource.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserSource.Location = New System.Drawing.Point(-2, -1)
        Me.WebBrowserSource.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserSource.Name = "WebBrowserSource"
        Me.WebBrowserSource.Size = New System.Drawing.Size(726, 209)
        Me.WebBrowserSource.TabIndex = 193
        '
        'Concordance
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.WebBrowserSource)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Concordance"
        Me.Text = "Concordance"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents WebBrowserSource As WebBrowser
End Class
