<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogin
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Text = "FrmLogin"
    End Sub

    Private lblTitle As System.Windows.Forms.Label
    Private lblUser As System.Windows.Forms.Label
    Private lblPass As System.Windows.Forms.Label
    Private lblConn As System.Windows.Forms.Label
    Private lblBilgi As System.Windows.Forms.Label
    Private txtUser As System.Windows.Forms.TextBox
    Private txtPass As System.Windows.Forms.TextBox
    Private txtConnStr As System.Windows.Forms.TextBox
    Private btnLogin As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private cmbLang As System.Windows.Forms.ComboBox
    Private chkRemember As System.Windows.Forms.CheckBox
    Private chkRememberDB As System.Windows.Forms.CheckBox
End Class
