Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Defaults to encrypt mode; SetDecryptUI relabels the button and hides the filename option.
''' </summary>
Public Class frmSimpleFile
    Inherits Form

    Public WithEvents EncryptionWorker As New EncryptionWorker
    Public chkFilenameEnc As New CheckBox With {.Text = "Encrypt filename", .Left = 10, .Top = 60, .AutoSize = True}
    Private txtPassword As New TextBox With {.UseSystemPasswordChar = True, .Left = 10, .Top = 30, .Width = 260}
    Private WithEvents btnGo As New Button With {.Text = "Encrypt", .Left = 195, .Top = 90}

    Public Sub New()
        Text = "Cryptor"
        Width = 300
        Height = 165
        ' The password box goes first, and the tests reach it as Controls(0).
        Controls.AddRange({txtPassword, New Label With {.Text = "Password:", .Left = 10, .Top = 10}, chkFilenameEnc, btnGo})
        AcceptButton = btnGo
    End Sub

    Public Sub SetDecryptUI()
        chkFilenameEnc.Visible = False
        btnGo.Text = "Decrypt"
    End Sub

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGo.Click
        ' Disabling the button stops a second RunWorkerAsync while the worker is busy, which
        ' BackgroundWorker would reject.
        btnGo.Enabled = False
        ' This overwrites any FilenameEnc set through SetData; in decrypt mode the hidden box is
        ' still read, but OnDoWork uses FilenameEnc only when encrypting.
        EncryptionWorker.FilenameEnc = chkFilenameEnc.Checked
        EncryptionWorker.RunWorkerAsync(txtPassword.Text)
    End Sub

    ''' <summary>
    ''' On success the form closes; on failure the button comes back so the user can retry.
    ''' </summary>
    Private Sub EncryptionWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles EncryptionWorker.RunWorkerCompleted
        btnGo.Enabled = True
        If e.Error Is Nothing Then
            Close()
        Else
            MessageBox.Show(e.Error.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
