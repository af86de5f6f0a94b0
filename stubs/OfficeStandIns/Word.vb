' A plain stand-in for the host program Word (ProgId "Word.Application"), for runs under Mono,
' where there is no COM: CreateObject finds this class in the helper's folder. It keeps the
' settings the Word helper makes and opens a document only when its file exists; it reads, prints
' and converts nothing. Members are those the Word helper calls up to its IsComObject check, and
' the printer restore and Quit after it.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Word.Application")>
Public Class WordApplication
    ''' <summary>
    ''' Starts as the system's default printer.
    ''' </summary>
    Public Property ActivePrinter As String = New CPrinterInfo().GetDefaultPrinterName()
    ''' <summary>
    ''' The release whose interface the helper drives ("16.0" takes its 2007-and-later path).
    ''' </summary>
    Public ReadOnly Property Version As String = "16.0"
    Public Property Visible As Boolean
    Public Property DisplayAlerts As Integer
    Public Property FeatureInstall As Integer
    Public Property AutomationSecurity As Integer
    Public Property DisplayDocumentInformationPanel As Boolean
    Public ReadOnly Property Options As New WordOptions
    Public ReadOnly Property WordBasic As New WordBasic
    Public ReadOnly Property AddIns As New WordAddIns
    Public ReadOnly Property Documents As New WordDocuments

    ''' <summary>
    ''' Ends the instance: its open documents are closed.
    ''' </summary>
    Public Sub Quit()
        Documents.CloseAll()
    End Sub
End Class

Public Class WordOptions
    Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean
    Public Property BackgroundSave As Boolean
    Public Property SavePropertiesPrompt As Boolean
    Public Property PromptUpdateStyle As Boolean
    Public Property ConfirmConversions As Boolean
    Public Property DoNotPromptForConvert As Boolean
    Public Property UpdateFieldsAtPrint As Boolean
    Public Property UpdateLinksAtPrint As Boolean
End Class

Public Class WordBasic
    Private m_bAutoMacrosDisabled As Boolean = False

    Public Sub DisableAutoMacros(Optional ByVal nDisable As Integer = 1)
        m_bAutoMacrosDisabled = (0 <> nDisable)
    End Sub
End Class

''' <summary>
''' The stand-in loads no add-ins, so there is none to unload.
''' </summary>
Public Class WordAddIns
    Public Sub Unload(ByVal bRemoveFromList As Boolean)
    End Sub
End Class

''' <summary>
''' A document is its file held open for reading; a missing file throws.
''' </summary>
Public Class WordDocuments
    Private m_oOpenFiles As New List(Of FileStream)

    Public Function OpenNoRepairDialog(ByVal FileName As String, Optional ByVal ConfirmConversions As Object = Nothing,
                                       Optional ByVal bReadOnly As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing,
                                       Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing,
                                       Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing,
                                       Optional ByVal WritePasswordTemplate As Object = Nothing, Optional ByVal Format As Object = Nothing,
                                       Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing,
                                       Optional ByVal OpenAndRepair As Object = Nothing, Optional ByVal DocumentDirection As Object = Nothing,
                                       Optional ByVal NoEncodingDialog As Object = Nothing, Optional ByVal XMLTransform As Object = Nothing) As Object
        Return Open(FileName)
    End Function

    Public Function Open(ByVal FileName As String, Optional ByVal ConfirmConversions As Object = Nothing,
                         Optional ByVal bReadOnly As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing,
                         Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing,
                         Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing,
                         Optional ByVal WritePasswordTemplate As Object = Nothing, Optional ByVal Format As Object = Nothing,
                         Optional ByVal Encoding As Object = Nothing) As Object
        Dim oFile As FileStream = File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
        m_oOpenFiles.Add(oFile)
        Return oFile
    End Function

    Friend Sub CloseAll()
        For Each oFile As FileStream In m_oOpenFiles
            oFile.Close()
        Next
        m_oOpenFiles.Clear()
    End Sub
End Class
