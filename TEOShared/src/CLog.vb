Imports System.IO
Imports System.Threading

Public Class CLog

    ''' <summary>
    ''' Appends one tab-separated line (time, module, title, message) to the log file, but only when
    ''' the LogFileWanted setting is nonzero or forceIt is True. A non-numeric setting makes CInt
    ''' fail, and the handler then returns without writing.
    ''' </summary>
    Public Sub SaveMessage(ByRef moduleName As String, ByRef title As String, ByRef message As String, Optional ByRef forceIt As Boolean = False)
        On Error GoTo ErrorHandler
        Dim logFileName As String
        Dim logFilePathName As String
        Dim writer As StreamWriter
        Dim logMutex As Mutex
        Dim logFileWanted As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "LogFileWanted", "0"))
        If Not (logFileWanted = 0) Or forceIt Then
            logFileName = "ElnetoSoftwareLog.txt"
            Dim defaultPathName As String
            Dim logLine As String
            defaultPathName = YSUtil_GetAppDataFolder(False) & logFileName
            logFilePathName = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "LogFilePathName", defaultPathName)
            logLine = CStr(Now) & vbTab & moduleName & vbTab & title & vbTab & message
            ' A named mutex is shared by every process that opens the same name, so writers in
            ' separate processes take turns at the file.
            logMutex = New Mutex(False, "D432EAFA-2C3C-4DDE-8807-DEBDFB152E3E")
            logMutex.WaitOne()
            If My.Computer.FileSystem.FileExists(logFilePathName) Then
                writer = New StreamWriter(logFilePathName, True)
            Else
                writer = New StreamWriter(logFilePathName, False)
            End If
            writer.WriteLine(logLine)
            writer.Flush()
            writer.Close()
            writer.Dispose()
            writer = Nothing
            logMutex.ReleaseMutex()
            logMutex.Dispose()
            logMutex = Nothing
        End If
        Exit Sub
ErrorHandler:
        ' Resume ends the error state and continues at ReleaseLog, where errors are ignored, so
        ' closing an unset writer or releasing an unheld mutex raises nothing further.
        Resume ReleaseLog
ReleaseLog:
        ' A failed write still closes the file and lets the other writers have the mutex.
        On Error Resume Next
        writer.Close()
        logMutex.ReleaseMutex()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Trims the log once it exceeds 2,097,152 bytes, keeping about the last 512,000 characters. A
    ''' missing file or any other error ends in the handler, and the function returns False.
    ''' </summary>
    Public Function Truncate(Optional ByRef toFileLength As Integer = -1) As Boolean
        On Error GoTo ErrorHandler
        Dim logFileName As String
        Dim logFilePathName As String
        Dim contents As String
        Dim logFileInfo As FileInfo
        Dim fileLength As Long
        Dim fileName As String
        Dim keepLength As Long
        Dim reader As StreamReader
        Dim writer As StreamWriter
        Dim maxLength As Long
        Dim cutPos As Integer
        Dim startPos As Integer
        logFileName = "ElnetoSoftwareLog.txt"
        logFilePathName = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "LogFilePathName", YSUtil_GetAppDataFolder(False) & logFileName)
        fileName = logFilePathName
        logFileInfo = New FileInfo(fileName)
        fileLength = logFileInfo.Length
        maxLength = 2097152
        keepLength = 512000
        If fileLength > maxLength Then
            reader = New StreamReader(fileName)
            contents = reader.ReadToEnd()
            reader.Close()
            reader.Dispose()
            reader = Nothing
            fileLength = contents.Length
            startPos = CInt(fileLength - keepLength)
            ' The cut moves forward to the next line feed, so the kept text starts on a whole
            ' line. For 2,100,000 characters, startPos is 1,588,000, and a line feed at 1,588,040
            ' gives cutPos 1,588,041 and keeps 511,959 characters. With no line feed after
            ' startPos, IndexOf gives -1 and the file is left unchanged.
            cutPos = contents.IndexOf(vbLf, startPos)
            If cutPos > 0 Then
                cutPos = cutPos + Len(vbLf)
                contents = contents.Substring(cutPos, CInt(fileLength - cutPos))
                writer = New StreamWriter(fileName)
                writer.Write(contents)
                writer.Close()
                writer.Dispose()
                writer = Nothing
            End If
        End If
        Return True
ErrorHandler:
        Err.Clear()
    End Function

End Class
