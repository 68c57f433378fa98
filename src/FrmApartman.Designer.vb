<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmApartman
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ' DataGridView
    Private dgvApartman As System.Windows.Forms.DataGridView

    ' Butonlar
    Private btnEkle As System.Windows.Forms.Button
    Private btnDuzenle As System.Windows.Forms.Button
    Private btnSil As System.Windows.Forms.Button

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

    ' Designer koduna müdahale etmeyin.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FrmApartman"
    End Sub

End Class
