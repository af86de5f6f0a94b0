' A plain stand-in for the host program Outlook (ProgId "Outlook.Application"), for runs under
' Mono, where there is no COM: CreateObject finds this class in the helper's folder. Its Inbox is
' the folder that the OUTLOOK_INBOX environment variable names: each .msg file there is one item,
' taken in name order, its subject the file name without ".msg". An item is unread unless its file
' is marked read-only. Nothing is printed. Members are those the Outlook helper calls up to its
' IsComObject and FinalReleaseComObject calls, and the Quit after them.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Outlook.Application")>
Public Class OutlookApplication
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Session As New OutlookSession

    ''' <summary>
    ''' Ends the instance; it holds no files open.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class OutlookSession
    Const olFolderInbox As Integer = 6

    ''' <summary>
    ''' Only the Inbox exists.
    ''' </summary>
    Public Function GetDefaultFolder(ByVal nFolder As Integer) As OutlookFolder
        If olFolderInbox <> nFolder Then
            Throw New ArgumentException("The folder " & nFolder & " doesn't exist.")
        End If
        Return New OutlookFolder
    End Function

    ''' <summary>
    ''' A missing file throws.
    ''' </summary>
    Public Function OpenSharedItem(ByVal sPath As String) As OutlookItem
        If Not File.Exists(sPath) Then
            Throw New FileNotFoundException("The message file '" & sPath & "' doesn't exist.")
        End If
        Return New OutlookItem(sPath)
    End Function
End Class

Public Class OutlookFolder
    Public ReadOnly Property Items() As List(Of OutlookItem)
        Get
            Dim oItems As New List(Of OutlookItem)
            Dim saFiles() As String = Directory.GetFiles(Environment.GetEnvironmentVariable("OUTLOOK_INBOX"), "*.msg")
            Array.Sort(saFiles)
            For Each sFile As String In saFiles
                oItems.Add(New OutlookItem(sFile))
            Next
            Return oItems
        End Get
    End Property
End Class

''' <summary>
''' A message is its file.
''' </summary>
Public Class OutlookItem
    Private m_sFile As String

    Public Sub New(ByVal sFile As String)
        m_sFile = sFile
    End Sub

    Public ReadOnly Property UnRead() As Boolean
        Get
            Return (File.GetAttributes(m_sFile) And FileAttributes.ReadOnly) = 0
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return Path.GetFileNameWithoutExtension(m_sFile)
        End Get
    End Property

    ''' <summary>
    ''' The file is already a message file, so any type saves a copy of it.
    ''' </summary>
    Public Sub SaveAs(ByVal sPath As String, Optional ByVal nType As Integer = 3)
        File.Copy(m_sFile, sPath, True)
    End Sub

    ''' <summary>
    ''' Nothing is held open, so closing keeps or discards nothing.
    ''' </summary>
    Public Sub Close(ByVal nSaveMode As Integer)
    End Sub
End Class
