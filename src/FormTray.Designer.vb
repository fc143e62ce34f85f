<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTray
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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDurum = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblDurum
        '
        Me.lblDurum.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDurum.Name = "lblDurum"
        Me.lblDurum.Text = "Durum"
        '
        'FormTray
        '
        Me.Controls.Add(Me.lblDurum)
        Me.Name = "FormTray"
        Me.Text = "garriTec"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblDurum As System.Windows.Forms.Label
End Class
