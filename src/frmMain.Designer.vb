<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Modificado para o Windows Form Designer. 
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        pnlHost = New Panel()
        wvWhats = New Microsoft.Web.WebView2.WinForms.WebView2()
        pnlHost.SuspendLayout()
        CType(wvWhats, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pnlHost
        ' 
        pnlHost.Controls.Add(wvWhats)
        pnlHost.Dock = DockStyle.Fill
        pnlHost.Location = New Point(0, 0)
        pnlHost.Name = "pnlHost"
        pnlHost.Size = New Size(1780, 996)
        pnlHost.TabIndex = 0
        ' 
        ' wvWhats
        ' 
        wvWhats.AllowExternalDrop = True
        wvWhats.CreationProperties = Nothing
        wvWhats.DefaultBackgroundColor = Color.White
        wvWhats.Dock = DockStyle.Fill
        wvWhats.Location = New Point(0, 0)
        wvWhats.Name = "wvWhats"
        wvWhats.Size = New Size(1780, 996)
        wvWhats.TabIndex = 0
        wvWhats.ZoomFactor = 1
        ' 
        ' FrmMain
        ' 
        AutoScaleDimensions = New SizeF(10F, 25F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1780, 996)
        Controls.Add(pnlHost)
        Name = "FrmMain"
        Text = "WA Helper Bridge"
        pnlHost.ResumeLayout(False)
        CType(wvWhats, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents pnlHost As Panel
    Friend WithEvents wvWhats As Microsoft.Web.WebView2.WinForms.WebView2

End Class
