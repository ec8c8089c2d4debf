Imports Cryptor
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class CryptorTests
    ''' <summary>
    ''' Shared between Run and the timer handler; Run resets all of them except filenameEnc.
    ''' </summary>
    Shared password, said As String, filenameEnc As Boolean, ticks As Integer

    ' Plays the user
    Shared Sub Answer(sender As Object, e As EventArgs)
        ' On tick 1 it records the button text, types the password and clicks; any other open
        ' form, such as a message box, has its title recorded and is closed; at tick 30 a form
        ' still open is recorded as "|open".
        ticks += 1
        ' ToArray takes a snapshot, so closing forms inside the loop does not change the
        ' collection being enumerated.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            Dim frm = TryCast(f, frmSimpleFile)
            If frm Is Nothing Then
                said &= "|" & f.Text
                f.Close()
            ElseIf ticks = 1 Then
                said &= DirectCast(frm.AcceptButton, Button).Text
                frm.Controls(0).Text = password
                frm.chkFilenameEnc.Checked = filenameEnc
                frm.AcceptButton.PerformClick()
            ElseIf ticks = 30 Then
                said &= "|open"
                frm.Close()
            End If
        Next
    End Sub

    Shared Function Run(pass As String, ParamArray args() As String) As String
        password = pass : said = "" : ticks = 0
        ' A WinForms timer ticks on the message loop that Main runs, so Answer acts while the form
        ' is shown.
        Using timer As New Timer With {.Enabled = True}
            AddHandler timer.Tick, AddressOf Answer
            CryptorMain.Main(args)
        End Using
        Return said
    End Function

    <Fact>
    Sub EncryptsWithHiddenNameAndDecryptsOnlyWithItsPassword()
        Dim dir = Directory.CreateDirectory(Path.GetTempFileName() & "d").FullName, plain = dir & "/é.txt"
        File.WriteAllText(plain, "secret")
        filenameEnc = True
        Assert.Equal("Encrypt", Run("pw", plain))
        File.Delete(plain)
        filenameEnc = False
        Dim enc = Directory.GetFiles(dir).Single()
        Assert.DoesNotContain("é.txt", enc)
        ' A wrong password shows the error, leaves the form open until tick 30 and creates no
        ' file.
        Assert.Equal("Decrypt|Error|open", Run("no", enc))
        Assert.Single(Directory.GetFiles(dir))
        Assert.Equal("Decrypt", Run("pw", enc))
        Assert.Equal("secret", File.ReadAllText(plain))
    End Sub

    <Fact>
    Sub ModeFlagOverridesExtensionOrShowsUsage()
        Dim enc = Path.GetTempFileName() & ".enc"
        File.WriteAllText(enc, "x")
        ' "1" forces encryption despite ".enc", "0" forces decryption, and "x" shows only an
        ' error.
        Assert.Equal("Encrypt", Run("pw", enc, "1"))
        Assert.StartsWith("Decrypt", Run("pw", Path.GetTempFileName(), "0"))
        Assert.Equal("|Error", Run("pw", enc, "x"))
    End Sub

    <Fact>
    Sub MissingFileHasNoLongNameAndShowsError()
        Dim name = Path.GetTempFileName()
        Assert.Equal(name, CryptorMain.GetLongName(name))
        Assert.Equal("", CryptorMain.GetLongName(name & "x"))
        Assert.Equal("|Error", Run("pw", name & "x"))
        Assert.Equal("|Error", Run("pw"))
    End Sub
End Class
