' A plain stand-in for the host program Acrobat (ProgIds "AcroExch.App" and "AcroExch.AVDoc"),
' for runs under Mono, where there is no COM: CreateObject finds these classes in the helper's
' folder. A document opens only when its file exists; nothing is read, printed or converted.
' Members are those the Acrobat helper calls up to its IsComObject check, and the Exit after it.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("AcroExch.App")>
Public Class AcrobatApp
    Private m_bVisible As Boolean = True

    Public Sub Hide()
        m_bVisible = False
    End Sub

    ''' <summary>
    ''' Ends the instance: every open document is closed.
    ''' </summary>
    Public Sub [Exit]()
        AcrobatAVDoc.CloseAll()
    End Sub
End Class

''' <summary>
''' A document view is its file held open for reading. All of them belong to the one program, so
''' they are kept in one list.
''' </summary>
<ProgId("AcroExch.AVDoc")>
Public Class AcrobatAVDoc
    Private Shared m_oOpenFiles As New List(Of FileStream)

    ''' <summary>
    ''' False when the file can't be opened.
    ''' </summary>
    Public Function Open(ByVal sFullPath As String, ByVal sTitle As String) As Boolean
        Try
            m_oOpenFiles.Add(File.Open(sFullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Friend Shared Sub CloseAll()
        For Each oFile As FileStream In m_oOpenFiles
            oFile.Close()
        Next
        m_oOpenFiles.Clear()
    End Sub
End Class
