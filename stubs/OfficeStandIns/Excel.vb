' A plain stand-in for the host program Excel (ProgId "Excel.Application"), for runs under Mono,
' where there is no COM: CreateObject finds this class in the helper's folder. It keeps the
' settings the XLS helper makes and opens a workbook only when its file exists; it reads, prints
' and converts nothing. Members are those the XLS helper calls up to its IsComObject check, and
' the Quit after it.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class ExcelApplication
    ''' <summary>
    ''' Starts as the system's default printer.
    ''' </summary>
    Public Property ActivePrinter As String = New CPrinterInfo().GetDefaultPrinterName()
    Public Property Visible As Boolean
    Public Property UserControl As Boolean
    Public Property Interactive As Boolean
    Public Property AskToUpdateLinks As Boolean
    Public Property DisplayAlerts As Boolean
    Public Property EnableLargeOperationAlert As Boolean
    Public Property AlertBeforeOverwriting As Boolean
    Public Property FeatureInstall As Integer
    Public ReadOnly Property Workbooks As New ExcelWorkbooks

    ''' <summary>
    ''' Ends the instance: its open workbooks are closed.
    ''' </summary>
    Public Sub Quit()
        Workbooks.CloseAll()
    End Sub
End Class

''' <summary>
''' A workbook is its file held open for reading; a missing file throws.
''' </summary>
Public Class ExcelWorkbooks
    Private m_oOpenFiles As New List(Of FileStream)

    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing,
                         Optional ByVal bReadOnly As Object = Nothing, Optional ByVal Format As Object = Nothing,
                         Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                         Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing,
                         Optional ByVal Delimiter As Object = Nothing, Optional ByVal Editable As Object = Nothing,
                         Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                         Optional ByVal AddToMru As Object = Nothing) As Object
        Dim oFile As FileStream = File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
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
