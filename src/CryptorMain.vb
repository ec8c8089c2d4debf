Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading


Public Class CryptorMain
    Public Declare Unicode Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameW" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer

    Private Shared bEncrypt As Boolean = True

    Public Shared Sub Main(ByVal args() As String)
        '--- Try to show UI in current culture, no point translating here as we assume encryption was performed by anotehr system
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        ' Must run before frmSimpleFile is created below, or its controls keep the classic look.
        Application.EnableVisualStyles()

        ' Case 0 is a single file argument; Case 1 means a mode flag follows, checked here so the
        ' later CDbl conversion cannot fail.
        Select Case args.Length - 1
            Case 0
            Case 1
                If Not IsNumeric(args(1)) Then
                    MessageBox.Show("Invalid input arguments: " & args(1) & " cannot be converted to an integer" & vbCrLf & vbCrLf _
                                  & "Required Argument format: Cryptor.exe [<file_to_use> [<1 -> encrypting>]]", _
                                    "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
        End Select

        Dim inputFileName As String
        Dim frmFile As New frmSimpleFile

        '--- Try to read in filename
        inputFileName = GetLongName(If(args.Length > 0, args(0), ""))
        If Not File.Exists(inputFileName) Then
            MessageBox.Show("The file '" & inputFileName & "' does not exist", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
            ' Case-insensitive, so "file.ENC" also selects decryption; every other extension
            ' selects encryption unless the flag overrides it.
            If String.Compare(Path.GetExtension(inputFileName), ".enc", True) = 0 Then
                bEncrypt = False
            Else
                bEncrypt = True
            End If
        End If

        '--- Are we encrypting?
        If args.Length > 1 Then bEncrypt = (CDbl(args(1)) = 1)

        '--- Tell worker thread what to do
        frmFile.EncryptionWorker.SetData(inputFileName, bEncrypt, frmFile.chkFilenameEnc.Checked)

        '--- Supply encrypt/decrypt info
        frmFile.EncryptionWorker.Encrypt = bEncrypt

        '--- Initialise the decryption dialog
        If Not bEncrypt Then frmFile.SetDecryptUI()

        '--- Start
        Application.Run(frmFile)
    End Sub

    ''' <summary>
    ''' Check whether the operating system is Windows XP or later
    ''' </summary>
    ''' <returns>
    ''' Returns True when the version is at least 5.1
    ''' </returns>
    Public Shared Function IsRunningXP() As Boolean
        Dim osInfo As OperatingSystem = Environment.OSVersion

        If osInfo.Version < New Version(5, 1) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Do get long filename on windows
    ''' </summary>
    ''' <param name="sShortFileName">
    ''' Short file name
    ''' </param>
    ''' <returns>
    ''' Returns long filename
    ''' </returns>

    Public Shared Function GetLongName(ByVal sShortFileName As String) As String
        Dim sPath As String
        Dim retvalue As Long

        ' Preallocated buffer the API writes into; its length is passed as the character count.
        sPath = Space(260)

        retvalue = GetLongPathName(sShortFileName, sPath, Len(sPath))

        ' The API returns the path length, so this trims the padding; on failure it returns 0,
        ' giving an empty name that fails the File.Exists check.
        Return Left(sPath, retvalue)
    End Function

End Class
