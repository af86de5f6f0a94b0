Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Reads print or convert settings from the command line, opens the workbook read-only through
''' late-bound Excel COM, then prints sheets or exports the workbook.
''' </summary>
Friend Class CXLSProcessor
    Inherits CCommon

    Const m_sHelperID As String = "XLSHelper"
    ''' <summary>
    ''' Negative values keep the fit modes apart from positive zoom percentages in m_nWSZoom; a
    ''' zoom argument of "-1", "-2" or "-3" therefore selects a fit mode.
    ''' </summary>
    Public Enum EFit
        fitWidth = -1
        fitHeight = -2
        fitToPage = -3
    End Enum
    ''' <summary>
    ''' Two Excel enumerations share this type: 0 and 1 are fixed-format types for
    ''' ExportAsFixedFormat, while 56 and 51 are file formats for SaveAs. ExportExcelFile
    ''' branches on these values, so they must stay distinct.
    ''' </summary>
    Public Enum XlFixedFormatType As Integer
        xlTypePDF = 0
        xlTypeXPS = 1
        xlTypeXLS = 56
        xlTypeXLSX = 51
    End Enum
#Region "XlSheetVisibility enumeration" ':ENUM
    '/// <summary>
    '/// Specifies the visible state of the worksheet.
    '/// </summary>
    Const xlSheetVisible As Int32 = -1
#End Region

#Region "XlFixedFormatQuality enumeration" ':ENUM
    '/// <summary>
    '/// Specifies the quality of the published document. The constant can be any one
    '/// of the constants in XlFixedFormatQuality. The default is xlQualityStandard.
    '/// </summary>
    Const xlQualityStandard As Int32 = 0
#End Region

#Region "Printing/converting data"
    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Int32 = 0
    Public m_bCollatePrintedCopies As Boolean
    Public m_bPrintDefaultWSOnly As Boolean = False
    Public m_WSheetsRangeToPrint As CRangesCollection = New CRangesCollection
    Public m_sWSheetsNamesToPrint As String = ""
    Public m_nWSZoom As Integer
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public m_bOwervriteExistingFile As Boolean = True
    Public m_sSRCFile As String
    Public m_PagesRange As CRangesCollection = New CRangesCollection
#End Region

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    Public Function XLSHelperLoadCMD() As Boolean
        ' Index 0 of GetCommandLineArgs is the executable path, so the action is at 1 and the
        ' values in the listings below start at index 2.
        Dim bRes As Boolean = False, sCmdArgs() As String = System.Environment.GetCommandLineArgs()
        Dim nMinimumCMDArgs As Int32
        ' Logging stays off until the log path argument is parsed, so argument errors reach
        ' only the console.
        SetLogFilePath("no")
        If sCmdArgs.Length < 2 Then
            '// There are insufficient quantity of command arguments
            MsgToConsole("XLSHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If
        m_sHelperAction = sCmdArgs(1).ToLower
        If m_sHelperAction = m_sPRINT Then
            '// check quantity of command string arguments
            nMinimumCMDArgs = 10
            If sCmdArgs.Length < nMinimumCMDArgs Then
                '// There are insufficient quantity of command arguments
                MsgToConsole("XLSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sCmdArgs.Length & " of " & nMinimumCMDArgs & ".")
                Return False
            End If
            '// We have to read:
            '// 0 - e.g. (path to Excel file) "C:\Users\Public\Documents\myfile.xls"
            '// 1 - e.g. (Printer Name) "\\PRINT-SERV\HP LaserJet 5000"
            '// 1 - e.g. (Printer Name) "Microsoft Office Document Image Writer"
            '// 2 - e.g. (number of copies to print) "1"
            '// 3 - e.g. (printing in original collation) 1/0 (1 - true, 0 - false, printed pages would follow in document order)
            '// 4 - e.g. (range of worksheets to print) "1,Finance,Project Cost,Mark-up"
            '// 5 - e.g. (ranges to print) "1-5,22-32,9"
            '// 6 - e.g. (worksheet zoom / fit) "fit-width|fit-height|fit-to-page|100"
            m_sSRCFile = sCmdArgs(2)
            m_sPrinterName = sCmdArgs(3)
            m_nCopiesToPrint = Convert.ToInt32(sCmdArgs(4))
            ' Any nonzero integer means True; text that is not a number throws here, out of
            ' this function.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(sCmdArgs(5)))
            ' The sheet list is lower-cased before use; "default" means the active sheet only.
            Dim sWSName As String = sCmdArgs(6).ToLower
            If sWSName = "default" Then
                m_bPrintDefaultWSOnly = True
            Else
                m_bPrintDefaultWSOnly = False
                m_WSheetsRangeToPrint.Add(sWSName)
                m_sWSheetsNamesToPrint = sWSName
            End If
            m_PagesRange.Add(sCmdArgs(7))
            Dim sZoom As String = sCmdArgs(8).ToLower
            Select Case sZoom
                Case "fit-width"
                    m_nWSZoom = EFit.fitWidth
                Case "fit-height"
                    m_nWSZoom = EFit.fitHeight
                Case "fit-to-page"
                    m_nWSZoom = EFit.fitToPage
                Case Else
                    Try
                        m_nWSZoom = Convert.ToInt32(sZoom)
                    Catch ex As Exception
                        ' Zoom text that is not a number falls back to 100%.
                        m_nWSZoom = 100
                    End Try
            End Select
            SetLogFilePath(sCmdArgs(9).ToLower)
            Try
                Dim cpi As New CPrinterInfo
                Dim sDriverName As String = cpi.GetPrinterDriverName(m_sPrinterName).ToLower
                ' Every value other than 100 is replaced, including the three negative fit
                ' modes.
                If sDriverName.Contains("universal document converter") And m_nWSZoom <> 100 Then
                    '// Note that Universal Document Converter 6.5 supports worksheet fit to page feature
                    '// but it doesn't support the zooming factor processing beyond the OS OpenXML API
                    '// Thus we timely interrupt the recreation of any worksheet Page Layout -> Scale to Fit -> Adjust to: "Fit All Columns on One Page"
                    '// ("fit entire sheet on a single page") [UDC-1316] Using PageLayout -> Scale to Fit options jeopardy the output XPS document correct processing
                    m_nWSZoom = 100
                End If
            Catch ex As Exception
                ' A failed driver lookup is only logged; parsing still reports success.
                SpannedMsgToLog("XLSHelperLoadCMD() fail in printer driver name detection. Exception message: " & ex.ToString)
            End Try
            bRes = True
        ElseIf m_sHelperAction = m_sCONVERT Then
            '// check quantity of command string arguments
            nMinimumCMDArgs = 8
            If sCmdArgs.Length < nMinimumCMDArgs Then
                '// There are insufficient quantity of command arguments
                MsgToConsole("XLSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sCmdArgs.Length & " of " & nMinimumCMDArgs & ".")
                Return False
            End If
            '// We have to read:
            '// 0 - command line
            '// 1 - e.g. (path to Excel file) "C:\Users\Public\Documents\myfile.xls"
            '// 2 - e.g. (output format) "pdf"
            '// 3 - e.g. (ranges to convert) "1-5,22-32,9"
            '// 4 - e.g. (path to output file) "C:\Users\Public\Documents\myXPSfile.*" or "C:\Users\Public\Documents\myXPSfile.xps"
            '// 5 - Overwrite existing file flag (either to overwrite existing yet existing file or modify its name in order to avoid overwrite) 1 - true, 0 - false
            '// 6 - log file configuration C:\myLOGpath, "no" - no logging, "ANY Other" - default log management with default log directory
            m_sSRCFile = sCmdArgs(2)
            m_sOutputFMT = sCmdArgs(3).ToLower
            m_PagesRange.Add(sCmdArgs(4))
            m_sOutputFilePath = sCmdArgs(5)
            m_bOwervriteExistingFile = Convert.ToBoolean(Convert.ToInt32(sCmdArgs(6)))
            SetLogFilePath(sCmdArgs(7).ToLower)
            bRes = True
        End If
        ' An action other than print or convert also reaches here, with bRes still False.
        SpannedMsgToLog("XLSHelperLoadCMD() succeed.")
        Return bRes
    End Function

    ''' <summary>
    ''' This takes Object because Excel is late-bound; it is handed to GetCOMServerObject as the
    ''' quit callback.
    ''' </summary>
    Public Function ExcelQuit(ByVal oApp As Object) As Boolean
        oApp.Quit()
        SpannedMsgToLog("ExcelQuit() function succeed.")
        Return True
    End Function

    Public Function ProcessExcelFile() As Boolean
        Dim bRes As Boolean = False
        SpannedMsgToLog("ProcessExcelFile(): Attempt to process document file '" & m_sSRCFile & "'.")
        Dim itfApp As Object, itfXLBook As Object
        Dim sFilePath As String = GetProcessableDocumentFile(m_sSRCFile)


        ' The printer list is diagnostic only; failure to read it does not stop processing.
        Dim sAvailablePrinters As Collections.Specialized.StringCollection
        Try
            SpannedMsgToLog(" ProcessExcelFile(): attempt to load list of available printers")
            Dim cpi As New CPrinterInfo
            sAvailablePrinters = cpi.GetInstalledPrinters
            For i = 0 To sAvailablePrinters.Count - 1
                SpannedMsgToLog(sAvailablePrinters.Item(i))
            Next
            SpannedMsgToLog(" ProcessExcelFile(): List of available printers is loaded")
            SpannedMsgToLog("Default printer name is: " & cpi.GetDefaultPrinterName)
        Catch ex As Exception
            SpannedMsgToLog("  ProcessExcelFile(): Printer info collection failed!' Exception message = '" & ex.Message & "'.")
        End Try

        Try
            itfApp = GetCOMServerObject("Excel.Application", AddressOf ExcelQuit)

        Catch ex As Exception
            '// there would be no release of Excel instance here becouse it null
            SpannedMsgToLog("ProcessExcelFile(): 'Excel.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            ' The culture has not been switched yet, so there is nothing to restore on this
            ' exit.
            Return False
        End Try
        ' Late-bound Excel calls run under en-US from here on; every return after this point
        ' restores saveCulture.
        Dim saveCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Set the application culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            ' Only an instance this process created is hidden; an instance that was already
            ' running keeps its visibility.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                itfApp.Visible = False
            End If
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try
        '// in the case of "excel." thus it is already available launched instance, 
        '// do not make it visible becouse of you have no privileges top left someone own task launched in visible mode 

        '// Set the Excel to be non-interactive so we can open 
        '// files without the risk of being blocked by dialogs
        '// The object can open files without showing a visual 
        '// authentication dialog box when opening linked objects
        Try
            ' All settings share one Try, so the first property that throws leaves every
            ' property after it unchanged.
            itfApp.UserControl = True
            itfApp.Interactive = False
            itfApp.AskToUpdateLinks = False
            itfApp.DisplayAlerts = False
            itfApp.EnableLargeOperationAlert = False
            itfApp.AlertBeforeOverwriting = False
            ' 0 is msoFeatureInstallNone, so a feature that is not installed raises an error
            ' instead of prompting.
            itfApp.FeatureInstall = 0
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in changing Excel application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Try
            SpannedMsgToLog(" ProcessExcelFile(): attempt to read ActivePrinter value")
            SpannedMsgToLog(" ProcessExcelFile(): ExcelApp.ActivePrinter = " + itfApp.ActivePrinter)
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in reading ActivePrinter value. Exception message: '" & ex.Message & "'.")
        End Try


        Try
            SpannedMsgToLog("ProcessExcelFile(): Attempt to open file '" & sFilePath & "'.")
            ' Arguments are positional: ReadOnly is True, IgnoreReadOnlyRecommended is True
            ' and AddToMru is False; their order matches Workbooks.Open's parameter list.
            itfXLBook = itfApp.Workbooks.Open(sFilePath, , True, , , , True, , , , , , False)
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): '" & sFilePath & "' file loading failed! Exception message: '" & ex.Message & "'.")
            Thread.CurrentThread.CurrentCulture = saveCulture
            ReleaseCOMServerObject()
            Return False
        End Try

        Try
            ' If the object is not a COM object, nothing is closed and bRes stays False.
            If Marshal.IsComObject(itfXLBook) Then
                SpannedMsgToLog("ProcessExcelFile(): Document is loaded: '" & sFilePath & "'.")
                If m_sHelperAction = m_sPRINT Then
                    bRes = PrintExcelFile(itfXLBook)

                ElseIf m_sHelperAction = m_sCONVERT Then
                    bRes = ConvertExcelFile(itfXLBook)
                Else
                    SpannedMsgToLog("ProcessExcelFile() error: Invalid action name: '" & m_sHelperAction & "'!")

                End If
                ' Marking the book saved and closing with False avoids a save prompt and
                ' leaves the source file unchanged, including the page setup changes made
                ' while printing.
                itfXLBook.Saved = True
                itfXLBook.Close(False)
                Marshal.FinalReleaseComObject(itfXLBook)
            End If

        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): failed attempt in accessing to Excel document! Exception message: '" & ex.Message & "'.")
        End Try
        Thread.CurrentThread.CurrentCulture = saveCulture
        ReleaseCOMServerObject()
        Return bRes
    End Function

    Private Function PrintExcelFile(ByRef itfXLBook As Object) As Boolean
        ' A copy count below 1 is rejected before any sheet is touched.
        If m_nCopiesToPrint < 1 Then
            SpannedMsgToLog(" PrintExcelFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        If m_bPrintDefaultWSOnly Then
            ' The active sheet prints even if it is hidden and whatever the sheet list says.
            Dim bRes As Boolean, oWSheet As Object = itfXLBook.ActiveSheet
            bRes = PrintWorksheet(oWSheet)
            If bRes Then
                SpannedMsgToLog(" PrintExcelFile(): Active Worksheet - PrintWorksheet() succeed")
            Else
                SpannedMsgToLog(" PrintExcelFile(): Active Worksheet - PrintWorksheet() failed")
            End If
            Return bRes
        Else
            Dim WSCounter As Integer = 0, nPrintCounter As Integer = 0
            ' WSCounter counts every worksheet, hidden ones included, so the numbers matched
            ' against m_WSheetsRangeToPrint are 1-based positions in Worksheets, not positions
            ' among visible sheets. A sheet is also in range when its name, in any case, is listed.
            For Each wsheet In itfXLBook.Worksheets
                WSCounter += 1
                ' Only xlSheetVisible (-1) passes; hidden and very hidden sheets are skipped.
                If wsheet.Visible <> xlSheetVisible Then
                    SpannedMsgToLog(" PrintExcelFile(): Worksheet #" & WSCounter & " is skiped because it is hidden")
                ElseIf Not m_WSheetsRangeToPrint.IsItemInCollection(WSCounter) And Array.IndexOf(m_sWSheetsNamesToPrint.Split(","c), wsheet.Name.ToLower) < 0 Then
                    SpannedMsgToLog(" PrintExcelFile(): Worksheet #" & WSCounter & " is skiped because it is out of range")
                Else
                    If PrintWorksheet(wsheet) Then
                        nPrintCounter += 1
                        SpannedMsgToLog(" PrintExcelFile(): Worksheet #" & WSCounter & " - PrintWorksheet() succeed")
                    Else
                        SpannedMsgToLog(" PrintExcelFile(): Worksheet #" & WSCounter & " - PrintWorksheet() failed")
                    End If
                End If
            Next
            ' True if at least one sheet printed; failures on other sheets are only logged.
            Return nPrintCounter > 0
        End If
    End Function



    Private Function PrintWorksheet(ByRef ws As Object) As Boolean
        Dim bRes As Boolean = False
        Try
            Dim nPagesRangeItemsQunatity As Integer = m_PagesRange.GetItemsQuantity
            If nPagesRangeItemsQunatity > 0 Then
                ' there is at least one pages range to print
                Dim nStart As Integer, nEnd As Integer, i As Integer
                Dim nMaxPage As Integer = 32767 'i.e. XlWSheetMaxPagesNo
                For i = 0 To nPagesRangeItemsQunatity - 1
                    ' A start of 0 or below is raised to 1.
                    nStart = CMath.Maximum(1, m_PagesRange.GeItem(i).m_nFirst)
                    nEnd = m_PagesRange.GeItem(i).m_nLast

                    ' Exit Try abandons this and all later ranges, but bRes keeps True from
                    ' earlier ranges; for ranges "1-5" then "40000-40010" the first prints and
                    ' the function returns True.
                    If nStart > nMaxPage Then
                        SpannedMsgToLog(" PrintWorksheet(): Pages range '" & nStart & "-" & nEnd & "' is out of the document!")
                        Exit Try
                    End If
                    ' A negative end, or one past 32767, means print to the last page.
                    If nEnd < 0 Or nEnd > nMaxPage Then
                        nEnd = nMaxPage     '//    XlWSheetMaxPagesNo
                    End If

                    Dim pageSetup As Object = ws.PageSetup
                    Select Case m_nWSZoom
                        Case EFit.fitWidth
                            ' With Zoom False, Excel scales by FitToPages; False on the other
                            ' dimension leaves that direction unlimited.
                            pageSetup.Zoom = False
                            pageSetup.FitToPagesTall = False
                            pageSetup.FitToPagesWide = 1
                        Case EFit.fitHeight
                            pageSetup.Zoom = False
                            pageSetup.FitToPagesTall = 1
                            pageSetup.FitToPagesWide = False
                        Case EFit.fitToPage
                            pageSetup.Zoom = False
                            pageSetup.FitToPagesTall = 1
                            pageSetup.FitToPagesWide = 1
                        Case Else
                            ' Excel accepts zoom values from 10 to 400; anything else throws
                            ' and is caught below as a print failure.
                            pageSetup.Zoom = m_nWSZoom
                    End Select

                    SpannedMsgToLog(" PrintWorksheet(): try call PrintOut( " & nStart & ", " & nEnd & ", " & m_nCopiesToPrint & ", 0, " & m_sPrinterName & ", " & m_bCollatePrintedCopies & " )")
                    ' Each range is a separate print job. The positional arguments are From,
                    ' To, Copies, Preview, ActivePrinter, PrintToFile (omitted) and Collate.
                    ws.PrintOut(nStart, nEnd, m_nCopiesToPrint, False, m_sPrinterName, , m_bCollatePrintedCopies)
                    ' This counts print calls multiplied by copies, not pages; two ranges at 3
                    ' copies add 6.
                    m_ProcessedPagesCounter += 1 * m_nCopiesToPrint
                    bRes = True
                Next
            Else
                SpannedMsgToLog(" PrintWorksheet(): Document printing failed! No page ranges to print!")
            End If

        Catch ex As Exception
            bRes = False
            SpannedMsgToLog(" PrintWorksheet(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Each page range triggers its own export to the same output path.
    ''' </summary>
    Private Function ConvertExcelFile(ByRef itfXLBook As Object) As Boolean
        Dim bRes As Boolean = False
        Try
            Dim nPagesRangeItemsQunatity As Integer = m_PagesRange.GetItemsQuantity()
            If nPagesRangeItemsQunatity > 0 Then
                ' there is at least one pages range to convert
                Dim nStart As Integer, nEnd As Integer, i As Integer
                Dim nMaxPage As Integer = 32767 'i.e. XlWSheetMaxPagesNo
                For i = 0 To nPagesRangeItemsQunatity - 1
                    nStart = CMath.Maximum(1, m_PagesRange.GeItem(i).m_nFirst)
                    nEnd = m_PagesRange.GeItem(i).m_nLast

                    If nStart > nMaxPage Then
                        SpannedMsgToLog(" ConvertExcelFile(): Pages range '" & nStart & "-" & nEnd & "' is out of the document!")
                        Exit Try
                    End If
                    If nEnd < 0 Or nEnd > nMaxPage Then
                        nEnd = nMaxPage     '//    XlWSheetMaxPagesNo
                    End If
                    SpannedMsgToLog(" ConvertExcelFile(): try call ExportExcelFile()")
                    If ExportExcelFile(itfXLBook, nStart, nEnd) Then
                        bRes = True
                        ' This counts successful exports, not pages.
                        m_ProcessedPagesCounter += 1
                        SpannedMsgToLog(" ConvertExcelFile(): ExportExcelFile() succeed")
                    Else
                        SpannedMsgToLog(" ConvertExcelFile(): ExportExcelFile() failed!")
                    End If
                Next
            Else
                SpannedMsgToLog(" ConvertExcelFile(): Document converting failed! No page ranges to convert!")
            End If
        Catch ex As Exception
            bRes = False
            SpannedMsgToLog(" ConvertExcelFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try
        Return bRes
    End Function

    Private Function ExportExcelFile(ByRef itfXLBook As Object, ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean
        Dim bRes As Boolean = False
        Dim sExportFilePath As String = m_sOutputFilePath

        ' A trailing "*" marks a folder: the output is named after GetFileName of the source
        ' plus "." and the format, e.g. "pdf". An empty output path throws here and is caught
        ' in ConvertExcelFile.
        If sExportFilePath.Substring(sExportFilePath.Length - 1) = "*" Then
            sExportFilePath = CombinePath(sExportFilePath.Substring(0, sExportFilePath.Length - 1), GetFileName(m_sSRCFile) & "." & m_sOutputFMT)
        End If
        Dim nOutFmt As Integer
        ' http://msdn.microsoft.com/en-us/library/ff197847.aspx public enum XlFileFormat Members
        Select Case m_sOutputFMT
            Case "pdf"
                nOutFmt = XlFixedFormatType.xlTypePDF
            Case "xps"
                nOutFmt = XlFixedFormatType.xlTypeXPS
            Case "xls"
                nOutFmt = XlFixedFormatType.xlTypeXLS '// XlFileFormat.xlExcel8
            Case "xlsx"
                nOutFmt = XlFixedFormatType.xlTypeXLSX '// XlFileFormat.xlOpenXMLWorkbook
            Case Else
                SpannedMsgToLog("  ExportExcelFile(): Unknown output format '" & m_sOutputFMT & "'!")
                Return False
        End Select
        ' With overwrite off, the existing file stays and the export goes to the name
        ' CreateUnicueFileName returns.
        If m_bOwervriteExistingFile Then
            RemoveFile(sExportFilePath)
        End If
        Dim sUniqueFilePath As String = CreateUnicueFileName(sExportFilePath)
        Try
            SpannedMsgToLog(" ExportExcelFile(): attempt to read ActivePrinter value")
            SpannedMsgToLog(" ExportExcelFile(): itfXLBook.Application.ActivePrinter = " + itfXLBook.Application.ActivePrinter)
        Catch ex As Exception
            SpannedMsgToLog("  ExportExcelFile(): ActivePrinter request failed!' Exception message = '" & ex.Message & "'.")
        End Try

        Try
            Select Case nOutFmt
                Case XlFixedFormatType.xlTypePDF, XlFixedFormatType.xlTypeXPS
                    SpannedMsgToLog(" ExportExcelFile(): try call ExportAsFixedFormat('" & sUniqueFilePath & "', " & nOutFmt & ")")
                    ' Arguments are Type, Filename, Quality, IncludeDocProperties True,
                    ' IgnorePrintAreas False, From, To and OpenAfterPublish False.
                    itfXLBook.ExportAsFixedFormat(nOutFmt, sUniqueFilePath, xlQualityStandard, True, False, nStart, nEnd, False)
                    bRes = True
                Case XlFixedFormatType.xlTypeXLS, XlFixedFormatType.xlTypeXLSX
                    SpannedMsgToLog(" ExportExcelFile(): try call SaveAs('" & sUniqueFilePath & "', " & nOutFmt & ")")
                    ' SaveAs ignores nStart and nEnd and writes the whole workbook, once per
                    ' page range.
                    itfXLBook.SaveAs(sUniqueFilePath, nOutFmt)
                    bRes = True
            End Select
        Catch ex As Exception
            SpannedMsgToLog("  ExportExcelFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
            ' Returning here skips the move, so a failed export never reaches sExportFilePath.
            Return False
        End Try
        If bRes Then
            SpannedMsgToLog("  ExportExcelFile(): Document is exported to '" & sUniqueFilePath & "'.")
            ' The overall result is whether the export could be moved to its final path.
            bRes = MoveFile(sUniqueFilePath, sExportFilePath)
        Else
            SpannedMsgToLog("  ExportExcelFile(): Document export attempt failed!'")
        End If
        Return bRes
    End Function
End Class
