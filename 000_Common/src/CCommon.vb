Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Base of every helper: the verbs, the HTML log, the helper's work folder, the COM server it
''' drives and the way the process closes.
''' </summary>
Public Class CCommon

    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    Public Const m_sGETINFO As String = "getinfo"
    Public Const m_sUNPACK As String = "unpack"
    Public Const m_sDOWNLOAD As String = "download"

    Public m_sHelperAction As String = ""
    Public m_ProcessedPagesCounter As Integer = 0
    Public m_HelperStartTime As Date = Now.ToLocalTime
    ''' <summary>
    ''' False makes GetCOMServerObject try a running instance before it creates one.
    ''' </summary>
    Public m_bOlwaysCreateNewCOMServerInstance As Boolean = True

    Public Delegate Function COMServerQuit(ByVal oApp As Object) As Boolean
    Public Enum iCOMServerCreationStatus
        nGetObject
        nCreateObject
    End Enum

    Private m_sHelperID As String
    Private m_sLogFilePath As String = Nothing
    Private m_COMServer As Object = Nothing
    Private m_COMServerQuit As COMServerQuit = Nothing
    Private m_COMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject

    Public Sub New(ByVal sHelperID As String)
        m_sHelperID = sHelperID
    End Sub

#Region "Log"
    ''' <summary>
    ''' "no" turns the log off, a rooted path is the log file itself, anything else gives a
    ''' default file beside the helper folder.
    ''' </summary>
    Public Sub SetLogFilePath(ByVal sLogFilePath As String)
        If "no" = sLogFilePath.ToLower Then
            m_sLogFilePath = Nothing
        ElseIf Path.IsPathRooted(sLogFilePath) Then
            m_sLogFilePath = sLogFilePath
        Else
            m_sLogFilePath = CombinePath(Path.GetTempPath(), m_sHelperID & ".log.htm")
        End If
    End Sub

    ''' <summary>
    ''' What a nested helper is handed for SetLogFilePath.
    ''' </summary>
    Public Function GetLogPath() As String
        If IsNothing(m_sLogFilePath) Then
            Return "no"
        End If
        Return m_sLogFilePath
    End Function

    Public Sub TextMsgToLog(ByVal sMsg As String)
        If IsNothing(m_sLogFilePath) Then
            Return
        End If
        Try
            CreateFolder(GetFileDirectory(m_sLogFilePath))
            File.AppendAllText(m_sLogFilePath, sMsg & vbCrLf)
        Catch ex As Exception
            MsgToConsole("TextMsgToLog() failed! Exception message: " & ex.Message)
        End Try
    End Sub

    Public Sub SpannedMsgToLog(ByVal sMsg As String)
        TextMsgToLog("<span>" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & m_sHelperID & ": " & sMsg & "</span><br>")
    End Sub

    Public Sub ErrorMsgToLog(ByVal sMsg As String)
        TextMsgToLog("<span style=""color:red"">" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & m_sHelperID & ": " & sMsg & "</span><br>")
    End Sub

    Public Sub MsgToConsole(ByVal sMsg As String)
        Console.WriteLine(sMsg)
    End Sub
#End Region

#Region "Files"
    ''' <summary>
    ''' The helper's own work folder under the temp folder, one per process.
    ''' </summary>
    Public Function GetHelperFolderPath() As String
        Dim sFolder As String = CombinePath(Path.GetTempPath(), m_sHelperID & "_" & Process.GetCurrentProcess().Id)
        CreateFolder(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Copies the source into the helper folder and returns the copy, which callers may delete
    ''' or rewrite.
    ''' </summary>
    Public Function GetProcessableDocumentFile(ByRef sFile As String) As String
        Dim sCopy As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileNameExt(sFile)))
        If Not CopyFile(sFile, sCopy) Then
            ErrorMsgToLog("GetProcessableDocumentFile(): unable to copy '" & sFile & "' to '" & sCopy & "'.")
        End If
        Return sCopy
    End Function

    Public Function CombinePath(ByVal sPath1 As String, ByVal sPath2 As String) As String
        Return Path.Combine(sPath1, sPath2)
    End Function

    Public Function GetFileName(ByRef sFile As String) As String
        Return Path.GetFileNameWithoutExtension(sFile)
    End Function

    Public Function GetFileNameExt(ByVal sFile As String) As String
        Return Path.GetFileName(sFile)
    End Function

    Public Function GetFileExt(ByVal sFile As String) As String
        Return Path.GetExtension(sFile)
    End Function

    Public Function GetFileDirectory(ByVal sFile As String) As String
        Return Path.GetDirectoryName(sFile)
    End Function

    Public Function GetFileLength(ByVal sFile As String) As Long
        Return New FileInfo(sFile).Length
    End Function

    Public Function CreateFolder(ByVal sFolder As String) As Boolean
        Try
            Directory.CreateDirectory(sFolder)
            Return True
        Catch ex As Exception
            ErrorMsgToLog("CreateFolder('" & sFolder & "') failed! Exception message: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops the characters a Windows file name can't hold.
    ''' </summary>
    Public Function ClearFileName(ByVal sFileName As String) As String
        Dim sResult As String = ""
        For Each ch As Char In sFileName
            If AscW(ch) >= 32 And "\/:*?""<>|".IndexOf(ch) < 0 Then
                sResult &= ch
            End If
        Next
        Return sResult
    End Function

    Public Function RemoveFile(ByRef sFile As String) As Boolean
        Try
            File.Delete(sFile)
            Return True
        Catch ex As Exception
            ErrorMsgToLog("RemoveFile('" & sFile & "') failed! Exception message: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function CopyFile(ByVal sSrcFile As String, ByVal sDstFile As String) As Boolean
        Try
            File.Copy(sSrcFile, sDstFile, True)
            Return True
        Catch ex As Exception
            ErrorMsgToLog("CopyFile('" & sSrcFile & "', '" & sDstFile & "') failed! Exception message: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function MoveFile(ByRef sSrcFile As String, ByRef sDstFile As String) As Boolean
        Try
            If Path.GetFullPath(sSrcFile) <> Path.GetFullPath(sDstFile) Then
                File.Delete(sDstFile)
                File.Move(sSrcFile, sDstFile)
            End If
            Return True
        Catch ex As Exception
            ErrorMsgToLog("MoveFile('" & sSrcFile & "', '" & sDstFile & "') failed! Exception message: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The path itself when it is free, else "name(1).ext", "name(2).ext" and so on. The name is
    ''' written back into sFile; bCreate reserves it with an empty file.
    ''' </summary>
    Public Function CreateUnicueFileName(ByRef sFile As String, Optional ByVal bCreate As Boolean = False) As String
        Dim sName As String = GetFileName(sFile)
        Dim sExt As String = GetFileExt(sFile)
        Dim sFolder As String = GetFileDirectory(sFile)
        Dim i As Integer = 0
        While File.Exists(sFile) Or Directory.Exists(sFile)
            i += 1
            sFile = CombinePath(sFolder, sName & "(" & i & ")" & sExt)
        End While
        If bCreate Then
            File.Create(sFile).Close()
        End If
        Return sFile
    End Function
#End Region

#Region "COM server"
    ''' <summary>
    ''' Takes a running instance only when m_bOlwaysCreateNewCOMServerInstance is False, else
    ''' creates one. Throws when neither works.
    ''' </summary>
    Public Function GetCOMServerObject(ByRef sCOMServerName As String, ByVal oQuit As COMServerQuit) As Object
        m_COMServer = Nothing
        m_COMServerQuit = oQuit
        If Not m_bOlwaysCreateNewCOMServerInstance Then
            Try
                m_COMServer = GetObject(, sCOMServerName)
                m_COMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                SpannedMsgToLog("GetCOMServerObject(): running '" & sCOMServerName & "' instance is taken.")
            Catch ex As Exception
                SpannedMsgToLog("GetCOMServerObject(): no running '" & sCOMServerName & "' instance: " & ex.Message)
            End Try
        End If
        If IsNothing(m_COMServer) Then
            m_COMServer = CreateObject(sCOMServerName)
            m_COMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
            SpannedMsgToLog("GetCOMServerObject(): '" & sCOMServerName & "' instance is created.")
        End If
        Return m_COMServer
    End Function

    Public Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return m_COMServerCreationStatus
    End Function

    ''' <summary>
    ''' Quits only an instance this run created, then lets the object go. Never throws.
    ''' </summary>
    Public Sub ReleaseCOMServerObject()
        Try
            If m_COMServerCreationStatus = iCOMServerCreationStatus.nCreateObject And Not IsNothing(m_COMServer) Then
                m_COMServerQuit(m_COMServer)
            End If
            If Marshal.IsComObject(m_COMServer) Then
                Marshal.FinalReleaseComObject(m_COMServer)
            End If
        Catch ex As Exception
            ErrorMsgToLog("ReleaseCOMServerObject() failed! Exception message: " & ex.Message)
        End Try
        m_COMServer = Nothing
        SpannedMsgToLog("ReleaseCOMServerObject(): COM server object is released.")
    End Sub
#End Region

#Region "Close"
    ''' <summary>
    ''' Removes the helper folder.
    ''' </summary>
    Public Sub Clean()
        Try
            Directory.Delete(GetHelperFolderPath(), True)
        Catch ex As Exception
            ErrorMsgToLog("Clean() failed! Exception message: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the time spent and, on success, the processed pages in the data block, then ends
    ''' the process with 0, or 1 on failure.
    ''' </summary>
    Public Sub CloseHelperApp(Optional ByVal rc As Boolean = False)
        SpannedMsgToLog("CloseHelperApp() begins")
        Clean()
        SpannedMsgToLog("TimeSpent= " & CInt(Now.ToLocalTime.Subtract(m_HelperStartTime).TotalSeconds) & " sec")
        If rc Then
            TextMsgToLog("<!--data-->")
            TextMsgToLog("PagesCount=" & m_ProcessedPagesCounter)
            TextMsgToLog("<!--/data-->")
            SpannedMsgToLog("CloseHelperApp( 'success' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(0)
        Else
            SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(1)
        End If
    End Sub

    Public Sub ExitProcess(ByVal nExitCode As Integer)
        Environment.Exit(nExitCode)
    End Sub
#End Region

End Class
