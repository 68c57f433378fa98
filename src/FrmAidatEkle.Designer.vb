<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmAidatEkle
    Inherits System.Windows.Forms.Form

    ' Designer değişken tanımlamaları
    Private components As System.ComponentModel.IContainer

    ' Form ve kontroller
    Private lblBaslik As System.Windows.Forms.Label
    Private lblDaire As System.Windows.Forms.Label
    Private cmbDaire As System.Windows.Forms.ComboBox

    Private lblTutar As System.Windows.Forms.Label
    Private txtTutar As System.Windows.Forms.TextBox

    Private lblTaksit As System.Windows.Forms.Label
    Private nudTaksit As System.Windows.Forms.NumericUpDown

    Private lblPeriyot As System.Windows.Forms.Label
    Private cmbPeriyot As System.Windows.Forms.ComboBox

    Private lblTarih As System.Windows.Forms.Label
    Private dtpTarih As System.Windows.Forms.DateTimePicker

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

    ' Designer koduna elle müdahale etmeyin.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FrmAidatEkle"
    End Sub

End Class
