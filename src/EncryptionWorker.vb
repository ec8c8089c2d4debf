Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Encrypts a file into "&lt;name&gt;.enc" or decrypts one back, always in the file's own
''' directory, with the password passed as the RunWorkerAsync argument; SetData must run first
''' because OnDoWork reads sFileName.
''' </summary>
Public Class EncryptionWorker
    Inherits BackgroundWorker

    Public Encrypt, FilenameEnc As Boolean
    Private sFileName As String

    Public Sub SetData(ByVal fileName As String, ByVal bEncrypt As Boolean, ByVal bFilenameEnc As Boolean)
        sFileName = fileName
        Encrypt = bEncrypt
        FilenameEnc = bFilenameEnc
    End Sub

    Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
        ' An upper bound of 15 gives a 16-byte salt.
        Dim salt(15) As Byte
        Dim sDir As String = Path.GetDirectoryName(sFileName)

        Using input As FileStream = File.OpenRead(sFileName)
            '--- The salt stands in clear first, then encrypted again as the check value
            If Encrypt Then
                RandomNumberGenerator.Create().GetBytes(salt)
            Else
                input.Read(salt, 0, salt.Length)
            End If
            ' Key and IV both come from one Rfc2898DeriveBytes stream (32 bytes, then the next
            ' 16), so the same password and salt rebuild the same pair on either side.
            Dim keyGen As New Rfc2898DeriveBytes(CStr(e.Argument), salt)
            Dim aes As New RijndaelManaged With {.Key = keyGen.GetBytes(32), .IV = keyGen.GetBytes(16)}

            If Encrypt Then
                ' A random name hides the original, which still travels inside the encrypted
                ' stream and is restored on decryption.
                Dim outName As String = If(FilenameEnc, Path.GetRandomFileName(), Path.GetFileName(sFileName)) & ".enc"
                Using output As FileStream = File.Create(Path.Combine(sDir, outName))
                    output.Write(salt, 0, salt.Length)
                    ' Disposing the CryptoStream before the outer file stream flushes the final
                    ' padded block into the file.
                    Using cs As New CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write)
                        Dim writer As New BinaryWriter(cs)
                        writer.Write(salt)
                        ' BinaryWriter writes the string with a length prefix, which ReadString
                        ' reads back when decrypting.
                        writer.Write(Path.GetFileName(sFileName))
                        input.CopyTo(cs)
                    End Using
                End Using
            Else
                '--- Not disposed: on a wrong password that would end the decryption and hide the error
                Dim reader As New BinaryReader(New CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read))
                ' A wrong password yields first bytes that differ from the clear salt, so this
                ' throws before any output file is created; the error reaches RunWorkerCompleted
                ' as e.Error.
                If Not reader.ReadBytes(salt.Length).SequenceEqual(salt) Then Throw New CryptographicException("Wrong password")
                ' File.Create overwrites any existing file with the stored name.
                Using output As FileStream = File.Create(Path.Combine(sDir, reader.ReadString()))
                    reader.BaseStream.CopyTo(output)
                End Using
            End If
        End Using
    End Sub
End Class
