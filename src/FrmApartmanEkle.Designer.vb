<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmApartmanEkle
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ' UI Elemanları
    Private txtAd As System.Windows.Forms.TextBox
    Private txtAdres As System.Windows.Forms.TextBox
    Private cmbSite As System.Windows.Forms.ComboBox
    Private btnKaydet As System.Windows.Forms.Button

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

    ' Designer kodunu elle düzenlemeyin
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FrmApartmanEkle"
    End Sub

End Class
