''' <summary>
''' Deletes one configured folder and its whole contents after a Yes/No confirmation, driven
''' entirely by the [SETTING] section of delfile.ini beside the executable. Everything runs in the
''' form's Load handler: it reads the keys through GetINIValue, validates them with IsDigit and
''' IsDrive, then deletes either a folder under a shell folder chosen by a CSIDL number or an
''' absolute path. Each failure shows a message box and ends the process with Environment.Exit, so
''' later steps only run when every earlier check passed. The exit code tells callers the outcome: 2
''' for a missing INI, 6 for blank or non-numeric values, 3 and 5 for some delete failures, 0 for
''' cancel.
''' </summary>
Public Class filedel
    ''' <summary>
    ''' These are ANSI entry points; the String buffers passed ByVal are marshalled as writable ANSI
    ''' buffers that the API fills with a null-terminated result.
    ''' </summary>
    Private Declare Function SHGetFolderPath Lib "shfolder" Alias "SHGetFolderPathA" (ByVal hwndOwner As IntPtr, ByVal nFolder As IntPtr, ByVal hToken As IntPtr, ByVal dwFlags As IntPtr, ByVal pszPath As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As IntPtr, ByVal lpFileName As String) As IntPtr
    Private Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As IntPtr, ByVal lpFileName As String) As IntPtr

    ''' <summary>
    ''' HRESULT values compared against the return of SHGetFolderPath in the Load handler.
    ''' </summary>
    Private Const S_OK As Integer = 0
    Private Const S_FALSE As Integer = 1
    Private Const E_INVALIDARG As Integer = &H80070057
    Private Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Buffer size in characters for each INI value, so longer values come back cut to fit.
    ''' </summary>
    Private Const MAX_LENGTH As Integer = 1024
    ''' <summary>
    ''' Directory of the running assembly; the Load handler appends "\delfile.ini" to it, so the INI
    ''' must sit beside the executable.
    ''' </summary>
    Public Shared Function GetAppPath() As String
        Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    ''' <summary>
    ''' Returns the text before the first null in a buffer of MAX_LENGTH nulls that the API fills; a
    ''' missing key or section yields "" because "" is passed as the default.
    ''' </summary>
    Private Function GetINIValue(ByVal KEY As String, ByVal Section As String, ByVal ININame As String) As String
        Dim buf As String = New String(ChrW(0), MAX_LENGTH)
        GetPrivateProfileString(Section, KEY, "", buf, Len(buf), ININame)
        GetINIValue = Strings.Left(buf, InStr(1, buf, vbNullChar) - 1)
    End Function
    ''' <summary>
    ''' True only when the string is non-empty and every character is 0-9, e.g. "26" gives True
    ''' while "-1" or "" give False.
    ''' </summary>
    Private Function IsDigit(Value As String) As Boolean
        If Len(Value) = 0 Then
            Return False
        End If
        For i As Long = 1 To Len(Value)
            If Not Mid(Value, i, 1) Like "[0-9]" Then
                Return False
            End If
        Next i
        Return True
    End Function
    ''' <summary>
    ''' Classifies a path by its length and first characters: "" gives -3, anything over 3
    ''' characters returns its length (e.g. "C:\Temp" gives 7), a non-letter first character gives
    ''' -2, a bare letter or "X:\" gives -1, and any other short form such as "C:" gives -10.
    ''' </summary>
    Private Function IsDrive(Value As String) As Integer
        If Len(Value) = 0 Then
            Return -3
        End If
        If Len(Value) > 3 Then
            Return Len(Value)
        End If
        If Not Mid(Value, 1, 1) Like "[A-Z,a-z]" Then
            Return -2
        End If
        If Len(Value) = 1 Then
            Return -1
        End If
        ' Mid(Value, 2, 2) takes characters two and three, so "C:\" matches while "C:" yields ":"
        ' and falls to -10.
        If Mid(Value, 2, 2) Like ":\" Then
            Return -1
        End If
        Return -10
    End Function
    Private Sub filedel_load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim csidl As String = ""
        Dim path As String
        Dim strPath As String
        Dim longCsidl As Long = -1
        Dim title As String
        Dim befmes As String
        Dim a_mes1 As String
        Dim a_mes2 As String
        Dim a_mes3 As String
        Dim cancel As String
        Dim Retcode As Integer = 0
        ' Exit code 2 is used only for a missing INI file.
        If Not System.IO.File.Exists(GetAppPath() + "\delfile.ini") Then
            MessageBox.Show("delfile.ini が存在しません", "エラー")
            Environment.Exit(2)
        End If
        ' Every key comes from the [SETTING] section of the same file; absent keys read as "" and
        ' are caught by the emptiness checks below.
        csidl = GetINIValue("PathCsidl", "SETTING", GetAppPath() + "\delfile.ini")
        path = GetINIValue("path", "SETTING", GetAppPath() + "\delfile.ini")
        title = GetINIValue("title", "SETTING", GetAppPath() + "\delfile.ini")
        befmes = GetINIValue("before_message", "SETTING", GetAppPath() + "\delfile.ini")
        a_mes1 = GetINIValue("after_message1", "SETTING", GetAppPath() + "\delfile.ini")
        a_mes2 = GetINIValue("after_message2", "SETTING", GetAppPath() + "\delfile.ini")
        a_mes3 = GetINIValue("after_message3", "SETTING", GetAppPath() + "\delfile.ini")
        cancel = GetINIValue("cancel_message", "SETTING", GetAppPath() + "\delfile.ini")
        ' A non-empty PathCsidl selects shell-folder mode, where path is relative to that folder;
        ' an empty one means path must be an absolute path.
        If csidl <> "" Then
            If IsDigit(csidl) = False Then
                MessageBox.Show("csidl 値が不正です", "エラー")
                Environment.Exit(6)
            End If
            ' Only the single-character values ".", "/" and "\" are rejected here; longer paths go
            ' on to the checks below.
            If Len(path) = 1 And Mid(path, 1, 1) = "." Then
                MessageBox.Show("pathに . のみの使用はできません", "エラー")
                Environment.Exit(-1)
            ElseIf Len(path) = 1 And Mid(path, 1, 1) = "/" Then
                MessageBox.Show("pathに / のみの使用はできません", "エラー")
                Environment.Exit(-1)
            ElseIf Len(path) = 1 And Mid(path, 1, 1) = "\" Then
                MessageBox.Show("pathに \ のみの使用はできません", "エラー")
                Environment.Exit(-1)
            End If
            ' Because IsDigit rejects signs, the parsed value is never -1, so -1 stays the marker
            ' for absolute-path mode.
            longCsidl = Long.Parse(csidl)
        Else
            ' Accepted absolute paths come back as their length (greater than 3) and fall through
            ' to the Else branch.
            Retcode = IsDrive(path)
            If Retcode = -1 Then
                MessageBox.Show("ドライブの先頭を指定しないでください", "エラー")
                Environment.Exit(-1)
            ElseIf Retcode = -2 Then
                MessageBox.Show("絶対パスが不正です", "エラー")
                Environment.Exit(-1)
            ElseIf Retcode = -3 Then
                MessageBox.Show("csidl値も絶対パスも空欄です", "エラー")
                Environment.Exit(-1)
            ElseIf Retcode = -10 Then
                MessageBox.Show("絶対パスを指定してください", "エラー")
                Environment.Exit(-1)
            Else
                '絶対パス OK
            End If
        End If
        ' These checks apply to both modes and run as one ElseIf chain, so only the first problem
        ' found is reported.
        If path = "" Then
            MessageBox.Show("path が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf path.Contains("..") = True Then
            MessageBox.Show(".. を含む利用はしないでください", "エラー")
            Environment.Exit(-1)
        ElseIf path.Contains("//") = True Then
            MessageBox.Show("// を含む利用はしないでください", "エラー")
            Environment.Exit(-1)
        ElseIf title = "" Then
            MessageBox.Show("title が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf befmes = "" Then
            MessageBox.Show("before_message が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf a_mes1 = "" Then
            MessageBox.Show("after_message1 が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf a_mes2 = "" Then
            MessageBox.Show("after_message2 が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf a_mes3 = "" Then
            MessageBox.Show("after_message3 が空欄です", "エラー")
            Environment.Exit(6)
        ElseIf cancel = "" Then
            MessageBox.Show("cancel_message が空欄です", "エラー")
            Environment.Exit(6)
        End If
        ' Nothing is deleted until the user answers Yes to before_message.
        Select Case MessageBox.Show(befmes, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Case DialogResult.Yes
                If longCsidl <> -1 Then
                    ' Buffer of MAX_PATH nulls for SHGetFolderPath to write the resolved folder
                    ' into.
                    strPath = New String(ChrW(0), MAX_PATH)
                    ' Flags of 0 ask for the folder's current path; the result code picks which
                    ' message is shown.
                    Select Case SHGetFolderPath(0, longCsidl, 0, 0, strPath)
                        Case S_OK
                            ' Keeps the text up to the first null written by the API.
                            strPath = Strings.Left(strPath, InStr(1, strPath, vbNullChar) - 1) 'パスの取得
                            ' Joins the shell folder and the relative path, e.g. "D:\Data" and
                            ' "Work\Tmp" give "D:\Data\Work\Tmp".
                            strPath = strPath + "\" + path
                            If System.IO.Directory.Exists(strPath) Then
                                'パスが存在するとき
                                Try
                                    ' Recursive delete removes every file and subfolder; the catch
                                    ' order matters because ArgumentNullException derives from
                                    ' ArgumentException and DirectoryNotFoundException from
                                    ' IOException, so each specific type must come before its
                                    ' base.
                                    System.IO.Directory.Delete(strPath, True)
                                Catch ex As ArgumentNullException
                                    MessageBox.Show(a_mes3 + vbNewLine + "フォルダが指定されていません", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(6)
                                Catch ex As ArgumentException
                                    MessageBox.Show(a_mes3 + vbNewLine + "フォルダ名の長さが0です", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(3)
                                Catch ex As IO.DirectoryNotFoundException
                                    MessageBox.Show(a_mes2, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(3)
                                Catch ex As IO.IOException
                                    MessageBox.Show(a_mes3 + vbNewLine + "フォルダは使用中です", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(5)
                                Catch ex As UnauthorizedAccessException
                                    MessageBox.Show(a_mes3 + vbNewLine + "アクセスが拒否されています", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(5)
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Environment.Exit(-1)
                                End Try
                                ' Success message; control then reaches Application.Exit at the
                                ' end of the handler.
                                MessageBox.Show(a_mes1, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                MessageBox.Show(a_mes2, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Environment.Exit(-1)
                            End If
                        ' The API returns S_FALSE when the folder id is valid but the folder does
                        ' not exist.
                        Case S_FALSE
                            MessageBox.Show(a_mes2, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(-1)
                        Case E_INVALIDARG
                            MessageBox.Show(a_mes3 + vbNewLine + "無効なcsidl値です", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(-1)
                        Case Else
                            MessageBox.Show(a_mes3, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(-1)
                    End Select
                Else
                    ' Absolute-path mode; path already passed IsDrive, so it is longer than a bare
                    ' drive root.
                    If System.IO.Directory.Exists(path) Then
                        'パスが存在するとき
                        Try
                            ' Same handling as the shell-folder branch, with the same exit codes
                            ' per exception type.
                            System.IO.Directory.Delete(path, True)
                        Catch ex As ArgumentNullException
                            MessageBox.Show(a_mes3 + vbNewLine + "フォルダが指定されていません", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(6)
                        Catch ex As ArgumentException
                            MessageBox.Show(a_mes3 + vbNewLine + "フォルダ名の長さが0です", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(3)
                        Catch ex As IO.DirectoryNotFoundException
                            MessageBox.Show(a_mes2, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(3)
                        Catch ex As IO.IOException
                            MessageBox.Show(a_mes3 + vbNewLine + "フォルダは使用中です", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(5)
                        Catch ex As UnauthorizedAccessException
                            MessageBox.Show(a_mes3 + vbNewLine + "アクセスが拒否されています", title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(5)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Environment.Exit(-1)
                        End Try
                        MessageBox.Show(a_mes1, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(a_mes2, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Environment.Exit(-1)
                    End If
                End If
            ' Cancelling shows cancel_message and exits with code 0 without touching the folder.
            Case DialogResult.No
                MessageBox.Show(cancel, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
        End Select
        ' Only reached after a successful delete, which closes the form instead of leaving it on
        ' screen.
        Application.Exit()
    End Sub
End Class
