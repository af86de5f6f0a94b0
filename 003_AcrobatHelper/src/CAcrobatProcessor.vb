' Drives Adobe Acrobat through COM automation to print a PDF, convert it to another format, or
' count its pages, with the settings read from the command line. AcrobatHelperLoadCMD has to run
' first, because it fills the public fields that the other methods read. ProcessAcrobatFile then
' gets the application, opens the document, reads its page count and JavaScript object, and passes
' control to PrintAcrobatFile, ConvertAcrobatFile or GetAcrobatFileInfo according to the action
' name. Each of those three adds to the inherited processed-pages counter. Once the document has
' been reached, ProcessAcrobatFile closes it and releases the COM server whether or not the chosen
' action succeeds.
Imports System
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' CLASS CAcrobatProcessor
''' </summary>
Friend Class CAcrobatProcessor
    Inherits CCommon

    Const m_sHelperID As String = "AcrobatHelper"
    '--------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub
    Public m_sPrinterName As String
    ''' <summary>
    ''' Stays 0 until AcrobatHelperLoadCMD runs, which sets it to 1 when -copies is absent;
    ''' GetAcrobatFileInfo multiplies by it, so a count of 0 would add nothing.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    ''' <summary>
    ''' Zero or less prints normally; a positive value turns on printing as an image and is used
    ''' directly as the bitmap DPI.
    ''' </summary>
    Public m_nPrintAsImage As Integer
    ''' <summary>
    ''' Assigned as is to the print parameters' pageHandling, so each enum number has to equal the
    ''' matching Acrobat constant listed above PrintAcrobatFile.
    ''' </summary>
    Public m_nPagesHandling As PagesHandling = PagesHandling.shrink
    Public m_bCenterPages As Boolean = True
    Public m_bAutorotatePages As Boolean = True
    Public m_bChooseTrayBySize As Boolean = True
    ''' <summary>
    ''' ConvertAcrobatFile matches this case-insensitively; an empty or unknown format saves without
    ''' a conversion ID.
    ''' </summary>
    Public m_sOutputFMT As String = Nothing
    Public m_sOutputFilePath As String = Nothing
    ''' <summary>
    ''' When False, ConvertAcrobatFile passes the target path through CreateUnicueFileName before
    ''' moving the result there.
    ''' </summary>
    Public m_bOwervriteExistingFile As Boolean
    Public m_sPDFFile As String
    ''' <summary>
    ''' Filled from -prange; the print and info paths read each item's m_nFirst and m_nLast or
    ''' intersect it with the document's page span.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection
    Enum PagesHandling
        none = 1
        fit = 2
        shrink = 3
        tileLarge = 4
        tileAll = 5
        nUp = 6
        booklet = 7
    End Enum
    ''' <summary>
    ''' Load commandline
    ''' </summary>
    Public Function AcrobatHelperLoadCMD() As Boolean
        SpannedMsgToLog("AcrobatHelperLoadCMD() begins")
        '-----------------------------------------------------------------------
        ' {"-src", "D:\trash\ft0.pdf", "-prn", "MyPDF",
        ' "-outfmt", "pdfa", "-outfile", "D:\trash\ft0.pdfa"} 
        '-----------------------------------------------------------------------
        Dim cmdParser As New CCmdLineParser(Environment.GetCommandLineArgs())
        ' Set before the command-line dumps below so they go to the log chosen by -log; "no" is
        ' passed when the option is absent.
        SetLogFilePath(cmdParser.GetFeatureValue("-log", "no"))

        SpannedMsgToLog("AcrobatHelperLoadCMD() command line:<br>" & vbNewLine _
                        & cmdParser.GetCommandLine())
        SpannedMsgToLog("AcrobatHelperLoadCMD() parsed features list:<br>" _
                        & vbNewLine & cmdParser.GetFeaturesList())

        ' ProcessAcrobatFile selects its action by this value; a value matching none of the action
        ' names is logged as invalid and processing returns False.
        m_sHelperAction = cmdParser.GetFeatureValue("-verb", "")
        m_sPDFFile = cmdParser.GetFeatureValue("-src", "")
        m_sPrinterName = cmdParser.GetFeatureValue("-prn", "")
        ' Defaults to one copy; a value below 1 makes PrintAcrobatFile fail before touching the
        ' printer.
        m_nCopiesToPrint = cmdParser.GetIntegerFeatureValue("-copies", 1)
        m_bCollatePrintedCopies = cmdParser.GetBooleanFeatureValue("-collate", True)
        m_nPrintAsImage = cmdParser.GetIntegerFeatureValue("-prnasimg", 0)
        ' The default, shrink, matches the field's initial value.
        m_nPagesHandling = CType(cmdParser.GetIntegerFeatureValue("-phandling", PagesHandling.shrink), PagesHandling)
        m_bChooseTrayBySize = cmdParser.GetBooleanFeatureValue("-traybysize", True)
        m_bAutorotatePages = cmdParser.GetBooleanFeatureValue("-autorotate", True)
        m_bCenterPages = cmdParser.GetBooleanFeatureValue("-center", True)

        ' "all" is the range text used when -prange is absent; how it becomes ranges depends on
        ' the collection's Add.
        m_PagesRange.Add(cmdParser.GetFeatureValue("-prange", "all"))
        m_sOutputFMT = cmdParser.GetFeatureValue("-outfmt", "")
        m_sOutputFilePath = cmdParser.GetFeatureValue("-outfile", "")
        m_bOwervriteExistingFile = cmdParser.GetBooleanFeatureValue("-overwrite", False)

        SpannedMsgToLog("AcrobatHelperLoadCMD() succeed.")
        ' Returns True in every case; missing options simply take the defaults given in each call
        ' above.
        Return True
    End Function
    ''' <summary>
    ''' Quit Acrobat
    ''' </summary>
    Public Function AcrobatQuit(ByVal oApp As Object) As Boolean
        ' The call is late bound, so it fails at run time if oApp has no Exit method.
        oApp.Exit()
        SpannedMsgToLog("AcrobatQuit() function succeed.")
        Return True
    End Function
    ''' <summary>
    ''' Create Acrobat instance
    ''' </summary>
    Public Function ProcessAcrobatFile() As Boolean
        Dim App As Object = Nothing
        Dim Doc As Object = Nothing
        Dim nPDFPages As Integer
        Dim PDDoc As Object = Nothing
        Dim jsObj As Object = Nothing
        Dim bDone As Boolean = False

        SpannedMsgToLog("ProcessAcrobatFile(): Attempt to process document file '" & m_sPDFFile & "'.")
        ' This path, not m_sPDFFile itself, is the one opened and reported in the later log lines.
        Dim sDocFilePath As String = GetProcessableDocumentFile(m_sPDFFile)

        '-----------------------------------------------------------------------
        ' Get Acrobat COM server object
        '-----------------------------------------------------------------------
        Try
            ' AcrobatQuit is handed over by address together with the ProgID. If this step fails,
            ' the function returns False before any document object exists.
            App = GetCOMServerObject("AcroExch.App", AddressOf AcrobatQuit)
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): 'AcroExch.App' instance creation failed! Exception message: '" _
                          & ex.Message & "'.")
            Return False
        End Try

        Try
            ' Hides the window only when the status equals nCreateObject; a failure here is logged
            ' and processing continues.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then _
                App.Hide()
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): fail in changing application visibility. Exception message: '" _
                          & ex.Message & "'.")
        End Try
        '-----------------------------------------------------------------------
        '   Attempt to access the document COM instance
        '-----------------------------------------------------------------------
        Try
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to CreateObject('AcroExch.AVDoc')")
            Doc = CreateObject("AcroExch.AVDoc")
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): fail in CreateObject('AcroExch.AVDoc'). Exception message: '" _
                          & ex.Message & "'.")
            ReleaseCOMServerObject()
            Return False
        End Try

        Try
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to open file '" & sDocFilePath & "'.")
            ' Open reports failure by returning False, so the explicit throw sends that case into
            ' the same cleanup as a COM exception.
            If Doc.Open(sDocFilePath, "") = False Then
                Throw New Exception("AVDocument.Open('" & sDocFilePath & "') failed!")
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): '" & sDocFilePath & "' file loading failed! Exception message: '" & ex.Message _
                          & "'.")
            Marshal.FinalReleaseComObject(Doc)
            ReleaseCOMServerObject()
            Return False
        End Try
        '-----------------------------------------------------------------------
        '   Now get access to the document structure and content
        '   COM Server object is loaded and we are access Acrobat app via COM
        '-----------------------------------------------------------------------
        If Marshal.IsComObject(Doc) = True Then
            SpannedMsgToLog("ProcessAcrobatFile(): Document is loaded: '" & sDocFilePath & "'.")
        Else
            ErrorMsgToLog("ProcessAcrobatFile(): failed attempt in access to Acrobat document COM object!")
            ' Jumps past the document close, since Doc is not a COM object here, and goes straight
            ' to releasing the server.
            GoTo EndSub
        End If
        Try
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to call 'AVDocument.GetPDDoc()'")
            PDDoc = Doc.GetPDDoc()
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): 'AVDocument.GetPDDoc()' call failed! Exception message: '" _
                          & ex.Message & "'.")
            ' True asks Acrobat to close without saving. Each later failure repeats this close and
            ' release before the jump, because EndSub only releases the server.
            Doc.Close(True)
            Marshal.FinalReleaseComObject(Doc)
            GoTo EndSub
        End Try
        Try
            ' The page count is needed by all three actions for clipping page ranges and counting
            ' processed pages.
            nPDFPages = PDDoc.GetNumPages() 'PDDocument.GetNumPages() 
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): 'PDDocument.GetNumPages()' call failed! Exception message: '" _
                          & ex.Message & "'.")
            Doc.Close(True)
            Marshal.FinalReleaseComObject(Doc)
            GoTo EndSub
        End Try

        Try
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to get access to JavaScript automation.")
            ' The JavaScript object supplies the SaveAs, getPrintParams and print calls used by
            ' the convert and print paths.
            jsObj = PDDoc.GetJSObject()
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): Attempt to get access to JavaScript automation failed! Exception message: '" _
                          & ex.Message & "'.")
            Doc.Close(True)
            Marshal.FinalReleaseComObject(Doc)
            GoTo EndSub
        End Try

        Try
            ' bDone keeps its initial False for an unknown action or an exception, and that value
            ' is what the function returns.
            Select Case m_sHelperAction
                Case m_sPRINT
                    bDone = PrintAcrobatFile(jsObj, nPDFPages)
                Case m_sCONVERT
                    bDone = ConvertAcrobatFile(jsObj, nPDFPages)
                Case m_sGETINFO
                    ' Page counting needs no JavaScript object, only the page total.
                    bDone = GetAcrobatFileInfo(nPDFPages)
                Case Else
                    ErrorMsgToLog("ProcessAcrobatFile() error: Invalid action name: '" & m_sHelperAction & "'!")
            End Select
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): failed attempt in accessing to Acrobat document! Exception message: '" & ex.Message & "'.")
        End Try
        Try
            ' The document is closed and released also when the chosen action throws.
            Doc.Close(True)
            Marshal.FinalReleaseComObject(Doc)
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): failed attempt in accessing to Acrobat document! Exception message: '" & ex.Message & "'.")
        End Try

' Reached both by falling through after the document is closed and by the GoTo jumps above.
EndSub:
        '-----------------------------------------------------------------------
        '   Release Acrobat COM Server object
        '-----------------------------------------------------------------------
        ReleaseCOMServerObject()
        Return bDone
    End Function

    ''' <summary>
    ''' Intersects each requested range with pages 1..nPDFPages and adds the length of the overlap
    ''' times the copy count; a range with no overlap gives Nothing and is skipped. For example, in
    ''' a 10-page document a range 8-15 overlaps as 8-10; if its length is 3, then 2 copies add 6.
    ''' The result tests the whole inherited counter, not just this call's additions.
    ''' </summary>
    Private Function GetAcrobatFileInfo(ByVal nPDFPages As Integer) As Boolean
        Dim nItems As Integer = m_PagesRange.GetItemsQuantity
        Dim resultRange As CRange

        For i As Integer = 0 To nItems - 1
            resultRange = m_PagesRange.GeItem(i).IntersectionWith(New CRange(1, nPDFPages))
            If Not IsNothing(resultRange) Then
                m_ProcessedPagesCounter += (resultRange.Length * m_nCopiesToPrint)
            End If
        Next

        Return (m_ProcessedPagesCounter > 0)
    End Function

    ''' <summary>
    ''' Maps the requested format to an Acrobat conversion ID, with "tif"/"tiff" and "htm"/"html"
    ''' treated alike. It saves to a work file in the helper folder, then moves that file to the
    ''' target path.
    ''' </summary>
    Private Function ConvertAcrobatFile(ByRef jsObj As Object, ByVal nPDFPages As Integer) As Boolean
        Const acrSaveAsPDFA = "com.callas.preflight.pdfa"
        Const acrSaveAsPDFX = "com.callas.preflight.pdfx"

        Const acrSaveAsWordDOC = "com.adobe.acrobat.doc"
        Const acrSaveAsWordDOCx = "com.adobe.acrobat.docx"
        Const acrSaveAsRTF = "com.adobe.acrobat.rtf"
        Const acrSaveAsExcellx = "com.adobe.acrobat.xlsx"

        Const acrSaveAsTIFF = "com.adobe.acrobat.tiff"
        Const acrSaveAsHTML = "com.adobe.acrobat.html"

        Dim bDone As Boolean = False
        Dim sFileType As String = ""

        Select Case m_sOutputFMT.ToLower
            Case "pdfa"
                sFileType = acrSaveAsPDFA
            Case "pdfx"
                sFileType = acrSaveAsPDFX
            Case "doc"
                sFileType = acrSaveAsWordDOC
            Case "docx"
                sFileType = acrSaveAsWordDOCx
            Case "rtf"
                sFileType = acrSaveAsRTF
            Case "xlsx"
                sFileType = acrSaveAsExcellx

            Case "tiff", "tif"
                sFileType = acrSaveAsTIFF
            Case "html", "htm"
                sFileType = acrSaveAsHTML
        End Select

        Dim sOutputFilePath As String = m_sOutputFilePath
        If m_bOwervriteExistingFile = False Then sOutputFilePath = CreateUnicueFileName(sOutputFilePath)
        ' The work file takes the target's file name and extension but sits in the helper folder
        ' and gets a unique name, so SaveAs never writes straight to the final path.
        Dim sWorkOutputFilePath As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath,
                                                                             GetFileNameExt(sOutputFilePath)))

        Try
            ' With no recognized format, SaveAs gets only the path, so Acrobat decides the output
            ' from that path alone.
            If "" = sFileType Then
                jsObj.SaveAs(sWorkOutputFilePath)
            Else
                jsObj.SaveAs(sWorkOutputFilePath, sFileType)
            End If

            bDone = True
        Catch ex As Exception
            ErrorMsgToLog("ConvertAcrobatFile(): SaveAs('" & sWorkOutputFilePath _
                          & "', '" & sFileType & "') failed! Exception message: '" _
                          & ex.Message & "'")
        End Try
        If bDone Then
            SpannedMsgToLog("ConvertAcrobatFile(): Document is exported to '" & sWorkOutputFilePath _
                            & "' (" & GetFileLength(sWorkOutputFilePath).ToString & " bytes).")
            ' The result becomes whatever MoveFile returns, while the full page count is added as
            ' soon as the save has succeeded.
            bDone = MoveFile(sWorkOutputFilePath, sOutputFilePath)
            m_ProcessedPagesCounter += nPDFPages
        Else
            ' On failure the work file is removed; an existing file at the target stays.
            RemoveFile(sWorkOutputFilePath)
            ErrorMsgToLog("ConvertAcrobatFile(): Document export attempt failed!'")
        End If

        Return bDone
    End Function

    'Enum pages handling.

    '    none = 1 (for acrPrintPageHandlingNone) - no scaling.
    '    fit = 2 (for acrPrintPageHandlingFit) - fit page to printer margins.
    '    shrink = 3 (for acrPrintPageHandlingShrink) - shrink large pages to fit printer margins.
    '    tileLarge = 4 (for acrPrintPageHandlingTileLarge) - tile large pages.
    '    tileAll = 5 (for acrPrintPageHandlingTileAll) - tile all pages.
    '    nUp = 6 (for acrPrintPageHandlingNUp) - multiple pages to a sheet.
    '    booklet = 7 (for acrPrintPageHandlingBooklet) - not implemented; will cause an exception.

    Private Function PrintAcrobatFile(ByRef jsObj As Object, ByVal nPDFPages As Integer) As Boolean
        Dim bDone As Boolean
        Dim pp As Object = Nothing

        PrintAcrobatFile = False
        ' Checked first so that no printer settings are changed when there is nothing to print.
        If m_nCopiesToPrint < 1 Then
            ErrorMsgToLog(" PrintAcrobatFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        Try
            SpannedMsgToLog(" PrintAcrobatFile(): Attempt to get access to PrintParams object")
            pp = jsObj.getPrintParams()
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to get access to PrintParams object failed! Exception message: '" _
                          & ex.Message & "'.")
            Return False
        End Try

        Try
            SpannedMsgToLog(" PrintAcrobatFile(): Attempt to change printing preferences.")

            pp.printerName = m_sPrinterName
            ' Silent interaction sends the job without showing Acrobat's print dialog.
            pp.interactive = pp.constants.interactionLevel.silent
            pp.pageHandling = m_nPagesHandling

            If 0 < m_nPrintAsImage Then
                pp.printAsImage = True
                ' m_nPrintAsImage
                '        300 = (for 300 DPI laser printer)
                '        600 = (for high resolution DPI)
                pp.bitmapDPI = m_nPrintAsImage
            Else
                pp.printAsImage = False
            End If

            Dim cn As Object = pp.constants.flagValues
            If m_bCenterPages = True Then
                ' Clearing suppressCenter leaves centering on; setting it turns centering off. The
                ' same pattern follows for rotation.
                pp.flags = pp.flags And Not cn.suppressCenter
            Else
                pp.flags = pp.flags Or cn.suppressCenter
            End If

            If m_bAutorotatePages = True Then
                pp.flags = pp.flags And Not cn.suppressRotate
                pp.nUpAutoRotate = True
            Else
                pp.flags = pp.flags Or cn.suppressRotate
                pp.nUpAutoRotate = False
            End If

            If m_bChooseTrayBySize = True Then
                ' Setting setPageSize lets Acrobat pick the paper source by page size; clearing it
                ' turns that choice off.
                pp.flags = pp.flags Or cn.setPageSize
            Else
                pp.flags = pp.flags And Not cn.setPageSize
            End If

        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to change printing preferences! Exception message: '" _
                          & ex.Message & "'.")
            Return False
        End Try

        ' Collated copies come from m separate passes of one copy each, so every set prints in
        ' page order. Uncollated printing is a single pass with NumCopies set to m. Only the last
        ' pass's result is returned.
        If m_bCollatePrintedCopies Then
            pp.NumCopies = 1
            For i As Integer = 1 To m_nCopiesToPrint
                bDone = PrintTheDocument(pp, jsObj, nPDFPages)
            Next
        Else
            pp.NumCopies = m_nCopiesToPrint
            bDone = PrintTheDocument(pp, jsObj, nPDFPages)
        End If

        Return bDone
    End Function

    ''' <summary>
    ''' Prints each requested range in turn, after raising its start to at least 1 and clamping its
    ''' end to the page total. For example, a range 0-15 in a 10-page document becomes pages 1-10,
    ''' sent as firstPage 0 and lastPage 9 because the print parameters count from zero. The result
    ''' is True once any range prints, and False as soon as any call throws, even if earlier ranges
    ''' already printed.
    ''' </summary>
    Function PrintTheDocument(ByRef pp As Object, ByRef jsObj As Object,
                              ByVal nPDFPages As Integer) As Boolean

        PrintTheDocument = False
        Try
            Dim nItems As Integer = m_PagesRange.GetItemsQuantity
            If 0 < nItems Then
                For i As Integer = 0 To nItems - 1

                    Dim nFrom As Integer = CMath.Maximum(1, m_PagesRange.GeItem(i).m_nFirst)
                    Dim nTo As Integer = m_PagesRange.GeItem(i).m_nLast
                    ' A start beyond the last page ends the loop, so this range and every range
                    ' after it are skipped.
                    If nFrom > nPDFPages Then
                        SpannedMsgToLog(" PrintAcrobatFile(): Pages range '" & nFrom & "-" & nTo & "' is out of the document!")
                        Exit For
                    End If
                    ' A negative end or one past the last page is replaced by the page total.
                    If 0 > nTo Or nTo > nPDFPages Then nTo = nPDFPages

                    pp.firstPage = nFrom - 1
                    pp.lastPage = nTo - 1

                    SpannedMsgToLog(" PrintAcrobatFile(): try call print()")
                    jsObj.print(pp)
                    SpannedMsgToLog(" PrintAcrobatFile(): print() succeed")
                    ' Each call adds the range length times the copies of this pass: one per pass
                    ' when collated. For example, range 2-4 with 3 copies adds 9 in all.
                    m_ProcessedPagesCounter += ((nTo - nFrom + 1) * pp.NumCopies)

                    PrintTheDocument = True
                Next i
            End If
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to call 'print()' failed! Exception message: '" _
                          & ex.Message & "'.")
            Return False
        End Try
    End Function
End Class
