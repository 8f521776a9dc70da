Imports System
Imports System.IO
Imports System.Net
Imports System.Diagnostics
Imports System.IO.Directory
Imports System.IO.Path
Imports System.IO.Compression

Public Class Form_升级
    ''' <summary>
    ''' Shared between Try_升级 and Button_确定_Click. Exename comes from the second line of update.txt
    ''' and is used later to relaunch the program, so it is only set once Try_升级 has got past the
    ''' version check.
    ''' </summary>
    Dim upver, myver, Exename As String

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The update work is started from the timer rather than from Load, so the form can appear
        ' before the blocking network calls begin.
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer is disabled first so the update runs only once.
        Timer1.Enabled = False
        Try_升级()
    End Sub

    ''' <summary>
    ''' Reads update.txt and fetches the server's version text. It compares that with the version
    ''' stored in the registry, downloads update.zip if the server is newer, and then enables
    ''' Button_确定 to install it. Every exit path except a successful download closes the form.
    ''' </summary>
    Private Sub Try_升级()

        If Not FileIO.FileSystem.FileExists(Application.StartupPath & "\update.txt") Then
            MsgBox("版本配置文件(update.txt)不存在！", vbInformation)
            Me.Close()
            Exit Sub
        End If

        Dim fs1 As New System.IO.FileStream(Application.StartupPath & "\update.txt", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read)
        Dim sr As New System.IO.StreamReader(fs1)
        Dim S1 As String
        S1 = sr.ReadToEnd()
        ' Lines(0) holds the version-info URL and Lines(1) the executable name. Both values sit
        ' after a three-character prefix that Right strips.
        Dim Lines() As String = Split(S1, vbCrLf)
        fs1.Close()
        sr.Close()

        Dim myurl As String = Microsoft.VisualBasic.Right(Lines(0), Len(Lines(0)) - 3)

        Dim upinfo As String = Get_网络文本(myurl)

        If upinfo = "" Then GoTo ErrExit1

        ' Ss(0) carries the server version and Ss(1) the zip URL, each after the same
        ' three-character prefix.
        Dim Ss() As String = Split(upinfo, vbCrLf)
        upver = Microsoft.VisualBasic.Right(Ss(0), Len(Ss(0)) - 3)
        Exename = Microsoft.VisualBasic.Right(Lines(1), Len(Lines(1)) - 3)
        ' This is the registry value under app Exename, section Settings, key myset_000. It
        ' defaults to 0 when the key is missing.
        myver = GetSetting(Exename, "Settings", "myset_000", 0)

        Dim myv, upv As Version
        ' And evaluates both TryParse calls. When both strings parse, versions are compared
        ' numerically: 1.10 counts as newer than 1.9. Otherwise a plain string comparison is used.
        ' A lone "0" is not a valid Version, so the default always falls back to the string
        ' comparison.
        If If(Version.TryParse(myver, myv) And Version.TryParse(upver, upv), myv < upv, myver < upver) Then
            ' tempUnzip is under the current directory, not StartupPath. It is cleared here so
            ' leftovers from an earlier run are not copied in.
            Dim DelPath As String = Combine(GetCurrentDirectory, "tempUnzip")
            If FileIO.FileSystem.DirectoryExists(DelPath) Then FileIO.FileSystem.DeleteDirectory(DelPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            myurl = Microsoft.VisualBasic.Right(Ss(1), Len(Ss(1)) - 3)
            If Get_下载网络文件(myurl, "update.zip") Then
                If FileIO.FileSystem.FileExists(Application.StartupPath & "\update.zip") Then
                    txtState.Text = "升级成功！按确定完成升级。"
                    ProgressBar_下载进度.Value = 100
                    Button_确定.Enabled = True
                Else
                    MsgBox("升级未成功，请稍候再试！", vbExclamation)
                    Me.Close()
                End If
            Else
                GoTo ErrExit1
            End If
        Else
            MsgBox("已是最新版本,不用升级！", vbInformation + MsgBoxStyle.ApplicationModal)
            Me.Close()
        End If

Exit1:

        Exit Sub

ErrExit1:

        MsgBox("网络没有连接或数据升级服务器忙，请稍候再试！", vbExclamation + MsgBoxStyle.ApplicationModal)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Installs the downloaded zip. If any step fails, for example a target file held open by the
    ''' running program, the handler jumps to LClick.
    ''' </summary>
    Private Sub Button_确定_Click(sender As Object, e As EventArgs) Handles Button_确定.Click

        On Error GoTo LClick
        Dim zipPath As String = Application.StartupPath & "\update.zip"
        Dim targetDirectory = Combine(GetCurrentDirectory, "tempUnzip")
        If FileIO.FileSystem.DirectoryExists(targetDirectory) Then FileIO.FileSystem.DeleteDirectory(targetDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)

        ZipFile.ExtractToDirectory(zipPath, targetDirectory)


        Dim theDir As New DirectoryInfo(targetDirectory)
        For Each theFile As FileInfo In theDir.GetFiles("*.*", SearchOption.AllDirectories)
            Dim targetFile As String = theFile.FullName
            ' This maps each extracted file back into StartupPath by swapping the temp folder
            ' prefix. For example, tempUnzip\sub\a.dll becomes StartupPath\sub\a.dll.
            Dim orgFile As String = Replace(targetFile, targetDirectory, Application.StartupPath)
            If File.Exists(orgFile) Then
                File.Delete(orgFile)
            End If
            ' Creates any subfolder that exists in the zip but not yet in the install folder.
            CreateDirectory(GetDirectoryName(orgFile))
            File.Copy(targetFile, orgFile)
        Next

        ' The temp folder and the zip are removed only after every file has been copied.
        FileIO.FileSystem.DeleteDirectory(targetDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)
        FileIO.FileSystem.DeleteFile(zipPath)

        Dim exeFile As String
        exeFile = Application.StartupPath & "\" & Exename & ".exe"

        If File.Exists(exeFile) Then
            Shell(exeFile, AppWinStyle.MinimizedFocus)
        End If

        Me.Close()

        Exit Sub

LClick:
        MsgBox("出错，请检查主程序是不是在运行中。", vbInformation)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns the whole response body decoded with the system's default ANSI code page. Any
    ''' failure yields "", which Try_升级 treats as a network error.
    ''' </summary>
    Public Function Get_网络文本(myurl As String) As String

        On Error GoTo LErr
        Dim myret As String
        Dim myRequest As HttpWebRequest
        Dim myResponse As HttpWebResponse
        Dim myReader As StreamReader
        Application.DoEvents()
        myRequest = WebRequest.Create(myurl)
        ' These timeouts are in milliseconds: 5 s to connect and respond, 3 s per read.
        myRequest.Timeout = 5000
        myRequest.ReadWriteTimeout = 3000
        myRequest.ContinueTimeout = 3000
        myResponse = myRequest.GetResponse
        myReader = New StreamReader(myResponse.GetResponseStream, System.Text.Encoding.Default)
        Application.DoEvents()
        If Not IsNothing(myReader) Then
            myret = myReader.ReadToEnd
            myReader.Close()
        Else
            myret = ""
        End If

        Return myret
LErr:
        Get_网络文本 = ""
    End Function

    Private Sub Button_压缩_Click(sender As Object, e As EventArgs)

        FolderBrowserDialog1.Description = "批量保存号码为文本文件，请选择目录："
        Dim SelectedPath As String
        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then
            SelectedPath = FolderBrowserDialog1.SelectedPath
        Else
            MsgBox("未选择目录，请重试！", vbInformation)
            Exit Sub
        End If
        If SelectedPath = "" Then Exit Sub

        ' The archive is written next to the chosen folder, in its parent directory, not inside
        ' it.
        Dim parent As String = Path.GetDirectoryName(SelectedPath)

        ZipFile.CreateFromDirectory(SelectedPath, parent + "/压缩.zip")

        Process.Start("explorer", parent)
    End Sub

    Private Sub Button_解压_Click(sender As Object, e As EventArgs)

        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.Filter = "压缩文件|*.zip"
        Dim result As DialogResult = openFileDialog1.ShowDialog() ' Show the dialog.
        If result = System.Windows.Forms.DialogResult.OK Then ' Test result.
            ' Extracts straight into the install folder, with no temp folder step.
            ZipFile.ExtractToDirectory(openFileDialog1.FileName, Application.StartupPath)

            Process.Start("explorer", Application.StartupPath)
        End If


    End Sub


    Private Function Get_下载网络文件(ByVal fileurl As String, ByVal localfile As String) As Boolean

        On Error GoTo LErr
        ' VB array bounds are inclusive, so this buffer holds 513 bytes.
        Dim myBuffData(512) As Byte
        Dim startTime As DateTime = DateAndTime.Now
        Dim request As System.Net.HttpWebRequest
        request = DirectCast(System.Net.WebRequest.Create(fileurl), System.Net.HttpWebRequest)
        request.Timeout = 10000
        Dim response As System.Net.HttpWebResponse
        response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)

        ' If the server sends no Content-Length, this is 0 and the progress updates below are
        ' skipped.
        Dim dwFileSize As Long = response.Headers.Get("Content-Length")
        Dim myReadStream As Stream = response.GetResponseStream()
        Dim myWriteStream As New FileStream(Application.StartupPath & "\" & localfile, System.IO.FileMode.Create)
        Dim lDwnFileSize As Long = 0
        Dim iByteSize As Long

        iByteSize = myReadStream.Read(myBuffData, 0, myBuffData.Length)
        While iByteSize > 0
            myWriteStream.Write(myBuffData, 0, iByteSize)
            Dim iSpan As Integer = DateAndTime.DateDiff(DateInterval.Second, startTime, DateAndTime.Now)
            lDwnFileSize += iByteSize
            ' Progress is refreshed at most about once per second. For example, 51,300 of 102,600
            ' bytes shows 50 %.
            If iSpan >= 1 AndAlso dwFileSize > 0 Then
                Dim sd As String
                sd = Math.Round((lDwnFileSize / dwFileSize) * 100.0, 2)
                txtState.Text = "已下载：" & sd & " %"
                ProgressBar_下载进度.Value = sd

                startTime = DateAndTime.Now
            End If
            ' Lets the form repaint and stay responsive during the synchronous read loop.
            Application.DoEvents()
            iByteSize = myReadStream.Read(myBuffData, 0, myBuffData.Length)
        End While
        txtState.Text = "下载完成！"
        myWriteStream.Close()
        myReadStream.Close()
        response.Close()
        Return True
LErr:
        ' Closes whatever was opened before the error and reports failure to the caller.
        If myWriteStream IsNot Nothing Then myWriteStream.Close()
        If response IsNot Nothing Then response.Close()
        Get_下载网络文件 = False
    End Function
End Class
