<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmDashboard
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FrmDashboard"
    End Sub

    Private lblBaslik As Label
    Private pnlMenu As FlowLayoutPanel
    Private pnlOzet As FlowLayoutPanel
    Private lblToplamDaire As Label
    Private lblBorcluDaire As Label
    Private lblTahsilat As Label
    Private lblToplamBorc As Label
    Private dgvBorclular As DataGridView
End Class
