' Provides shared helpers for driving PowerPoint and external command-line tools. The module holds
' one PowerPoint Application object, created when the module's shared fields are initialized.
' OpenPresentation and ClosePresentation both use that object. The tool paths all point beside the
' running executable. The file and directory wrappers create the parent directory before they
' write, copy or move. EXECUTE runs a hidden process, gathers its standard error and output as the
' lines arrive, waits for it to exit, and returns the text and exit code through ByRef parameters;
' each EXECUTE_* helper checks that its tool exists and then delegates to EXECUTE.
Imports System.Runtime.CompilerServices

''' <summary>
''' 実行時定数等です。
''' </summary>
Public Module CoreA

#Region "Const etc."

    ''' <summary>
    ''' PowerPoint アプリケーションオブジェクトです。
    ''' </summary>
    Public ReadOnly Application As New Microsoft.Office.Interop.PowerPoint.Application

    ''' <summary>
    ''' 7za.exe のファイルパスです。
    ''' </summary>
    Public ReadOnly FILE_PATH_OF_7ZA_EXE As String = CombinePath(My.Application.Info.DirectoryPath, "7za.exe")

    ''' <summary>
    ''' ffmpeg.exe のファイルパスです。
    ''' </summary>
    Public ReadOnly FILE_PATH_OF_FFMPEG_EXE As String = CombinePath(My.Application.Info.DirectoryPath, "ffmpeg.exe")

    ''' <summary>
    ''' MP4Box.exe のファイルパスです。
    ''' </summary>
    Public ReadOnly FILE_PATH_OF_MP4BOX_EXE As String = CombinePath(My.Application.Info.DirectoryPath, "MP4Box.exe")

    ''' <summary>
    ''' libmp4v2.dll のファイルパスです。
    ''' </summary>
    Public ReadOnly FILE_PATH_OF_LIBMP4V2_DLL As String = CombinePath(My.Application.Info.DirectoryPath, "libmp4v2.dll")

    ''' <summary>
    ''' mp4chaps.exe のファイルパスです。
    ''' </summary>
    Public ReadOnly FILE_PATH_OF_MP4CHAPS_EXE As String = CombinePath(My.Application.Info.DirectoryPath, "mp4chaps.exe")

#End Region

#Region "String"

    ''' <summary>
    ''' 現在の日時と時刻を文字列に変換します。
    ''' </summary>
    Public Function T() As String
        ' Now is read once so that the formatted date and the fractional part come from the same
        ' instant.
        Dim current As Date = Date.Now
        ' Ticks Mod 10000000 is the fraction of the current second in 100-nanosecond units, padded
        ' to seven digits; ticks ending in 0012345 give ".0012345". In a custom format, '/' and
        ' ':' take the current culture's separators.
        Return String.Format("{0:yyyy/MM/dd HH:mm:ss}.{1:d7}", current, current.Ticks Mod 10000000)
    End Function

    ''' <summary>
    ''' 文字列のフォーマットを行います。
    ''' </summary>
    Public Function F(format As String, ParamArray args() As Object) As String
        Return String.Format(format, args)
    End Function

    ''' <summary>
    ''' 複数の値をカンマ(,)区切りで一つの文字列にし、それを角カッコ([ ])で囲んだ文字列を返します。
    ''' </summary>
    Public Function C(ParamArray args() As Object) As String
        ' C(1, "a", 2) yields "[ 1 ][ a ][ 2 ]", and a single argument yields "[ x ]".
        Return "[ " & Join(args, " ][ ") & " ]"
    End Function

#End Region

#Region "Logger"

    ''' <summary>
    ''' ログを出力します。
    ''' </summary>
    Public Sub L(ParamArray args() As Object)
    End Sub

#End Region

#Region "Utility"

    Public Function FormatTime(timespan As TimeSpan) As String
        ' Uses the Hours component of the TimeSpan, which runs 0 to 23, and not TotalHours; 1 h 2
        ' min 3.045 s becomes "01:02:03.045".
        Return String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", timespan.Hours, timespan.Minutes, timespan.Seconds, timespan.Milliseconds)
    End Function

    ''' <summary>
    ''' Returns the value in big-endian order, most significant byte first; &amp;H01020304 becomes
    ''' {1, 2, 3, 4}.
    ''' </summary>
    Public Function Int32ToBytes(value As Integer) As Byte()
        Dim ret As Byte() = New Byte(3) {}
        ' Shifts bind tighter than And, so each byte is shifted and then masked; for -1 the
        ' arithmetic shift keeps the sign bits, and every byte comes out as 255.
        ret(0) = CByte(value >> 24 And &HFF)
        ret(1) = CByte(value >> 16 And &HFF)
        ret(2) = CByte(value >> 8 And &HFF)
        ret(3) = CByte(value >> 0 And &HFF)
        Return ret
    End Function

#End Region

#Region "Path"

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger treat these thin wrappers as non-user code, so with
    ''' Just My Code it steps through them.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Function CombinePath(directoryPath As String, relativePath As String) As String
        ' Adds a separator only when one is missing: "C:\app" and "C:\app\" both combine with
        ' "7za.exe" to give "C:\app\7za.exe".
        Return directoryPath & If(directoryPath.EndsWith(System.IO.Path.DirectorySeparatorChar), "", System.IO.Path.DirectorySeparatorChar) & relativePath
    End Function

#End Region

#Region "Directory"

    <DebuggerNonUserCode()>
    Public Sub ThrowExceptionIfNotFoundDirectory(directoryPath As String)
        If Not System.IO.Directory.Exists(directoryPath) Then
            ' Thrown without a message or path, so callers cannot tell from the exception which
            ' directory was missing.
            Throw New System.IO.DirectoryNotFoundException
        End If
    End Sub

    <DebuggerNonUserCode()>
    Public Sub CreateDirectoryIfNotExists(directoryPath As String)
        ' In Visual Basic, Nothing compares equal to "", so a Nothing from GetDirectoryName (for a
        ' root path) and "" (for a bare file name) are both skipped.
        If directoryPath <> "" AndAlso Not System.IO.File.Exists(directoryPath) Then
            ' Creates every missing level of the path and does nothing if the directory already
            ' exists.
            My.Computer.FileSystem.CreateDirectory(directoryPath)
        End If
    End Sub

    <DebuggerNonUserCode()>
    Public Sub CreateParentDirectoryIfNotExists(fileOrDirectoryPath As String)
        ' For "out\sub\a.txt" this ensures that "out\sub" exists; the last segment is always
        ' treated as the item itself.
        CreateDirectoryIfNotExists(System.IO.Path.GetDirectoryName(fileOrDirectoryPath))
    End Sub

    <DebuggerNonUserCode()>
    Public Sub CopyDirectory(sourceDirectoryPath As String, destinationDirectoryPath As String)
        ' The parent must exist first, so that the copy can create the destination directory
        ' beneath it.
        CreateParentDirectoryIfNotExists(destinationDirectoryPath)
        My.Computer.FileSystem.CopyDirectory(sourceDirectoryPath, destinationDirectoryPath)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub MoveDirectory(sourceDirectoryPath As String, destinationDirectoryPath As String)
        CreateParentDirectoryIfNotExists(destinationDirectoryPath)
        My.Computer.FileSystem.MoveDirectory(sourceDirectoryPath, destinationDirectoryPath)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub DeleteDirectoryIfExists(DirectoryPath As String)
        If System.IO.Directory.Exists(DirectoryPath) Then
            ' Removes the directory together with all its files and subdirectories.
            My.Computer.FileSystem.DeleteDirectory(DirectoryPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
    End Sub

#End Region

#Region "File"

    <DebuggerNonUserCode()>
    Public Sub ThrowExceptionIfNotFoundFile(filePath As String)
        If Not System.IO.File.Exists(filePath) Then
            ' As with the directory check, no file name is carried in the exception.
            Throw New System.IO.FileNotFoundException
        End If
    End Sub

    <DebuggerNonUserCode()>
    Public Sub CopyFile(sourceFilePath As String, destinationFilePath As String)
        CreateParentDirectoryIfNotExists(destinationFilePath)
        ' Overwrite is not requested, so the copy fails if the destination file already exists.
        My.Computer.FileSystem.CopyFile(sourceFilePath, destinationFilePath)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub MoveFile(sourceFilePath As String, destinationFilePath As String)
        CreateParentDirectoryIfNotExists(destinationFilePath)
        ' As with CopyFile, an existing destination file makes the move fail.
        My.Computer.FileSystem.MoveFile(sourceFilePath, destinationFilePath)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub DeleteFileIfExists(filePath As String)
        If System.IO.File.Exists(filePath) Then
            My.Computer.FileSystem.DeleteFile(filePath)
        End If
    End Sub

    <DebuggerNonUserCode()>
    Public Function ReadAllBytes(filePath As String) As Byte()
        Return My.Computer.FileSystem.ReadAllBytes(filePath)
    End Function

    <DebuggerNonUserCode()>
    Public Function ReadAllText(filePath As String) As String
        Return My.Computer.FileSystem.ReadAllText(filePath)
    End Function

    <DebuggerNonUserCode()>
    Public Function ReadAllText(filePath As String, encoding As System.Text.Encoding) As String
        Return My.Computer.FileSystem.ReadAllText(filePath, encoding)
    End Function

    <DebuggerNonUserCode()>
    Public Sub WriteAllBytes(filePath As String, data As Byte(), append As Boolean)
        CreateParentDirectoryIfNotExists(filePath)
        ' When append is True the bytes go after the existing content; otherwise the file is
        ' replaced.
        My.Computer.FileSystem.WriteAllBytes(filePath, data, append)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub WriteAllText(filePath As String, text As String, append As Boolean)
        CreateParentDirectoryIfNotExists(filePath)
        ' Without an encoding argument, My.Computer.FileSystem writes UTF-8 text.
        My.Computer.FileSystem.WriteAllText(filePath, text, append)
    End Sub

    <DebuggerNonUserCode()>
    Public Sub WriteAllText(filePath As String, text As String, append As Boolean, encoding As System.Text.Encoding)
        CreateParentDirectoryIfNotExists(filePath)
        My.Computer.FileSystem.WriteAllText(filePath, text, append, encoding)
    End Sub

#End Region

#Region "Presentation"

    ''' <summary>
    ''' プレゼンテーションを開きます。
    ''' </summary>
    Public Function OpenPresentation(filePath As String, Optional [readOnly] As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse, Optional untitled As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse, Optional withWindow As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoFalse) As Microsoft.Office.Interop.PowerPoint.Presentation
        ' The arguments map in order to ReadOnly, Untitled and WithWindow; with the defaults the
        ' presentation opens for editing, keeps its file name and shows no window.
        Return Application.Presentations.Open(filePath, [readOnly], untitled, withWindow)
    End Function

    ''' <summary>
    ''' 指定したプレゼンテーションを閉じます。
    ''' </summary>
    Public Sub ClosePresentation(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation)
        ' Any error from Close is ignored, so a presentation that is already closed or a failed
        ' COM call does not stop the caller.
        On Error Resume Next
        If presentation IsNot Nothing Then presentation.Close()
        On Error GoTo 0 ' 終わったら元に戻す
        ' The parameter is ByRef, so the caller's variable is cleared even when Close failed.
        presentation = Nothing
    End Sub

#End Region

#Region "Process"

    ''' <summary>
    ''' Runs a program to completion and blocks the calling thread until it exits; the results come
    ''' back only through the three ByRef parameters.
    ''' </summary>
    Public Sub EXECUTE(fileName As String, arguments As String, workingDirectory As String, ByRef standardErrorText As String, ByRef standardOutputText As String, ByRef exitCode As Integer)

        Dim proc As Process = Nothing

        Try

            ' A missing program raises FileNotFoundException before the ByRef results are reset,
            ' so the caller's old values stay as they were.
            ThrowExceptionIfNotFoundFile(fileName)

            ' 実行結果を初期化します。
            standardErrorText = ""
            standardOutputText = ""
            exitCode = 0

            ' プロセスの起動情報を構築します。
            Dim psi As New System.Diagnostics.ProcessStartInfo
            With psi
                .Arguments = arguments
                .CreateNoWindow = True
                .Domain = Nothing
                .ErrorDialog = False
                .ErrorDialogParentHandle = Nothing
                .FileName = fileName
                .LoadUserProfile = False
                .Password = Nothing
                ' Redirection needs UseShellExecute = False, which is set below; the streams are
                ' then read asynchronously through the event handlers.
                .RedirectStandardError = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
                ' Encoding.Default is the system ANSI code page on .NET Framework, so tool output
                ' is decoded with that code page and not as UTF-8.
                .StandardErrorEncoding = System.Text.Encoding.Default
                .StandardOutputEncoding = System.Text.Encoding.Default
                .UserName = Nothing
                .UseShellExecute = False
                .Verb = Nothing
                .WindowStyle = ProcessWindowStyle.Hidden
                .WorkingDirectory = workingDirectory
            End With

            ' 実行結果を保持するバッファを初期化します。
            Dim errorBuffer As New System.Text.StringBuilder
            Dim outputBuffer As New System.Text.StringBuilder

            ' 実行結果を書き込みます。
            Dim errorDataReceived As New DataReceivedEventHandler(Sub(sender As Object, e As DataReceivedEventArgs) errorBuffer.AppendLine(e.Data))
            ' When a stream closes, the handler is called with e.Data = Nothing, and AppendLine
            ' then adds a final empty line, so the returned text ends with an extra line break.
            Dim outputDataReceived As New DataReceivedEventHandler(Sub(sender As Object, e As DataReceivedEventArgs) outputBuffer.AppendLine(e.Data))

            ' プロセスを作成します。
            proc = New System.Diagnostics.Process
            With proc
                AddHandler .ErrorDataReceived, errorDataReceived
                AddHandler .OutputDataReceived, outputDataReceived
                AddHandler .Exited, Sub(sender As Object, e As EventArgs)
                                        ' 空のイベントハンドラ
                                    End Sub
                .EnableRaisingEvents = True
                .StartInfo = psi
                .Start()
                ' Asynchronous reads can start only after Start, and they keep the child from
                ' blocking on a full pipe while this thread waits.
                .BeginErrorReadLine()
                ' WaitForExit with no timeout also waits for the asynchronous output handlers to
                ' finish, so the buffers are complete when they are read below.
                .BeginOutputReadLine()
                ' すべてが終わったら
                .WaitForExit()
                ' 終了コードを得ます。
                exitCode = .ExitCode
                ' 実行結果を得ます。
                standardErrorText = errorBuffer.ToString()
                standardOutputText = outputBuffer.ToString()
            End With

        Catch ex As Threading.ThreadAbortException

            ' Throw with no argument rethrows and keeps the original stack trace; every other
            ' exception also propagates, after the Finally block runs.
            Throw

        Finally

            ' proc is still Nothing if the file check or the start-info setup failed, and in that
            ' case there is nothing to release.
            If proc IsNot Nothing Then
                Try
                    ' Close and Dispose are each guarded on their own, so a failure in one does
                    ' not skip the other or hide the original exception.
                    proc.Close()
                Catch
                    ' 何もしません。
                End Try
                Try
                    proc.Dispose()
                Catch
                    ' 何もしません。
                End Try
            End If

        End Try

    End Sub

#End Region

#Region "Process (Helper)"

    Public Sub EXECUTE_7ZA_EXE(arguments As String, workingDirectory As String, ByRef standardErrorText As String, ByRef standardOutputText As String, ByRef exitCode As Integer)
        Try
            ' Checks the fixed tool path here, and EXECUTE checks the same path again before it
            ' starts the process.
            ThrowExceptionIfNotFoundFile(FILE_PATH_OF_7ZA_EXE)
            EXECUTE(FILE_PATH_OF_7ZA_EXE, arguments, workingDirectory, standardErrorText, standardOutputText, exitCode)
        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            ' 何もしません。
        End Try
    End Sub

    Public Sub EXECUTE_FFMPEG_EXE(arguments As String, workingDirectory As String, ByRef standardErrorText As String, ByRef standardOutputText As String, ByRef exitCode As Integer)
        Try
            ThrowExceptionIfNotFoundFile(FILE_PATH_OF_FFMPEG_EXE)
            ' The ffmpeg path follows the same pattern: check the file, then run it with the
            ' caller's arguments and working directory.
            EXECUTE(FILE_PATH_OF_FFMPEG_EXE, arguments, workingDirectory, standardErrorText, standardOutputText, exitCode)
        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            ' 何もしません。
        End Try
    End Sub

    Public Sub EXECUTE_MP4BOX_EXE(arguments As String, workingDirectory As String, ByRef standardErrorText As String, ByRef standardOutputText As String, ByRef exitCode As Integer)
        Try
            ThrowExceptionIfNotFoundFile(FILE_PATH_OF_MP4BOX_EXE)
            EXECUTE(FILE_PATH_OF_MP4BOX_EXE, arguments, workingDirectory, standardErrorText, standardOutputText, exitCode)
        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            ' 何もしません。
        End Try
    End Sub

    Public Sub EXECUTE_MP4CHAPS_EXE(arguments As String, workingDirectory As String, ByRef standardErrorText As String, ByRef standardOutputText As String, ByRef exitCode As Integer)
        Try
            ' The library file is checked before the executable, so a missing DLL is reported even
            ' when mp4chaps.exe is present.
            ThrowExceptionIfNotFoundFile(FILE_PATH_OF_LIBMP4V2_DLL)
            ThrowExceptionIfNotFoundFile(FILE_PATH_OF_MP4CHAPS_EXE)
            EXECUTE(FILE_PATH_OF_MP4CHAPS_EXE, arguments, workingDirectory, standardErrorText, standardOutputText, exitCode)
        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            ' 何もしません。
        End Try
    End Sub

#End Region

End Module
