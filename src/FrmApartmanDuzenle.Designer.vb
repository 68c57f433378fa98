<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmApartmanDuzenle
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ' Form elemanları
    Private txtAd As System.Windows.Forms.TextBox
    Private txtAdres As System.Windows.Forms.TextBox
    Private cmbSite As System.Windows.Forms.ComboBox
    Private btnKaydet As System.Windows.Forms.Button
    Private btnIptal As System.Windows.Forms.Button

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
        Text = "FrmApartmanDuzenle"
    End Sub

End Class
