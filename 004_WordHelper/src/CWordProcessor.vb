''' <summary>
''' Runs one Word automation job for one document. WordHelperLoadCMD reads the command-line switches
''' into the public fields. ProcessWordFile then gets a Word.Application COM server, adjusts its
''' options, and opens the document through OpenWordFile. It then prints it, exports it to PDF,
''' PDF/A, XPS or DOC, or only counts its pages. Each action adds to the inherited
''' m_ProcessedPagesCounter by intersecting the requested page ranges with the document's page
''' count. When the first open used OpenNoRepairDialog, print and convert first resave the document
''' twice as copies in the helper folder and act on the second copy; WordHelperLoadCMD must run
''' before ProcessWordFile because the later steps read only the fields it fills.
''' </summary>
Class CWordProcessor

    Inherits CCommon

    ''' <summary>
    ''' Passed to the base constructor as this helper's identifier.
    ''' </summary>
    Const m_sHelperID As String = "WordHelper"

    ''' <summary>
    ''' Numeric values of Word enumerations, written out here because Word is reached only through
    ''' late-bound Object references.
    ''' </summary>
    Const wdPrintRangeOfPages = 4
    Const wdStatisticPages = 2
    Const wdAlertsNone = 0
    Const wdDoNotSaveChanges = 0
    Const wdPropertyPages = 14

    Const wdPrintAllDocument As Integer = 0
    ''' <summary>
    ''' Returned by GetMHTEncoding when an MHT file declares only utf-8, and then passed as the
    ''' Encoding argument when the file is opened.
    ''' </summary>
    Const msoEncodingUTF8 As Integer = 65001

    ''' <summary>
    ''' Arguments for Document.ExportAsFixedFormat; ExportWordFile chooses between the PDF and XPS
    ''' values from m_OutputFMT.
    ''' </summary>
    Const wdExportFormatPDF As Integer = 17
    Const wdExportFormatXPS As Integer = 18
    Const wdExportOptimizeForPrint As Integer = 0
    Const wdExportAllDocument As Integer = 0
    Const wdExportFromTo As Integer = 3
    Const wdExportDocumentWithMarkup As Integer = 7
    Const wdExportCreateWordBookmarks As Integer = 2
    Const wdExportDocumentContent As Integer = 0

    'Convert action options
    Public m_sPrinterName As String = Nothing

    ''' <summary>
    ''' The field default of 0 is replaced by WordHelperLoadCMD, whose default is 1. PrintWordFile
    ''' refuses values below 1, and the print and info page counts are multiplied by this value.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies = True

    ''' <summary>
    ''' When True, PrintWordFile looks up the selected paper size of the target printer and passes
    ''' it to PrintOut.
    ''' </summary>
    Public m_bFitPagesToPrinterPageSize = False
    ''' <summary>
    ''' Pdf and PdfA both use ExportAsFixedFormat; PdfA only sets its last argument to True, which
    ''' is the PDF/A option in Word's parameter order. Doc is written with SaveAs instead.
    ''' </summary>
    Public Enum FileFormat
        Pdf = 0
        PdfA = 1
        Xps = 2
        Doc = 3
    End Enum
    ''' <summary>
    ''' Stays at Pdf (0) until WordHelperLoadCMD parses -outfmt.
    ''' </summary>
    Public m_OutputFMT As FileFormat
    ''' <summary>
    ''' Final destination of a conversion; ExportWordFile writes into the helper folder first and
    ''' copies the result here.
    ''' </summary>
    Public m_sOutputFilePath As String = Nothing
    ''' <summary>
    ''' When False, ExportWordFile passes the destination through CreateUnicueFileName before
    ''' copying to it.
    ''' </summary>
    Public m_bOwervriteExistingFile As Boolean
    Public m_sDocFile As String = Nothing

    ''' <summary>
    ''' Page ranges to process, filled from -prange. Each CWordRange exposes m_sFirst and m_sLast as
    ''' strings. The print and export code treat a last value of "-1" as open-ended, and first "0"
    ''' with an open end as the whole document.
    ''' </summary>
    Public m_PagesRange As CWordRangesCollection = New CWordRangesCollection
    ''' <summary>
    ''' Used for every open, including the converted copies, and masked in the log by HideSecret.
    ''' </summary>
    Public m_sPassword As String = Nothing
    ''' <summary>
    ''' When non-empty, ProcessWordFile writes this text at the top of the document, and
    ''' OpenWordFile opens the file read-write so the insertion is allowed.
    ''' </summary>
    Public m_sMailHeader As String = ""
    ''' <summary>
    ''' Like a mail header, either of these two flags makes OpenWordFile open read-write, because it
    ''' edits the opened document by deleting comments or updating fields.
    ''' </summary>
    Public m_bSkipComments As Boolean = False
    Public m_bUpdateFields As Boolean = False
    ''' <summary>
    ''' When True, ProcessWordFile records Word's recent-files list, its display flag and its limit
    ''' before processing, and puts them back at EndSub.
    ''' </summary>
    Private m_bKeepRecentFiles = False

    Public Sub New()
        MyBase.New(m_sHelperID)

    End Sub

    ''' <summary>
    ''' Reads every switch whatever the verb is, then returns True only when -verb matches one of
    ''' the print, info or convert action names from the base class. Logging is configured first so
    ''' that the following steps are logged.
    ''' </summary>
    Public Function WordHelperLoadCMD() As Boolean

        WordHelperLoadCMD = False

        Dim oCP As New CCmdLineParser(System.Environment.GetCommandLineArgs())

        'Base command line fetures
        SetLogFilePath(oCP.GetFeatureValue("-log", "no"))

        SpannedMsgToLog("WordHelperLoadCMD() begins")
        ' The -spwd value is replaced with *** in both logged copies of the command line.
        SpannedMsgToLog("WordHelperLoadCMD() command line: " & HideSecret(oCP.GetCommandLine(), oCP.GetFeatureValue("-spwd", "")))
        SpannedMsgToLog("WordHelperLoadCMD() parsed features list: " & HideSecret(oCP.GetFeaturesList, oCP.GetFeatureValue("-spwd", "")))

        m_sHelperAction = oCP.GetFeatureValue("-verb", "")

        ' For all actions it is important to get user password for the document password requestest scenario 
        m_sDocFile = oCP.GetFeatureValue("-src", "")
        m_sPassword = oCP.GetFeatureValue("-spwd", "")

        'Printing features
        m_sPrinterName = oCP.GetFeatureValue("-prn", "")
        m_nCopiesToPrint = oCP.GetIntegerFeatureValue("-copies", 1)
        m_bCollatePrintedCopies = oCP.GetBooleanFeatureValue("-collate", True)
        ' The -prange text is handed to the range collection as one entry; with no switch the text
        ' is "all".
        m_PagesRange.Add(oCP.GetFeatureValue("-prange", "all"))
        m_bFitPagesToPrinterPageSize = oCP.GetBooleanFeatureValue("-fit2prn", False)


        'Geometric and resources optimization
        Dim strFormat As String = oCP.GetFeatureValue("-outfmt", "pdf").ToLower()
        If strFormat = "xps" Then
            m_OutputFMT = FileFormat.Xps
        Else
            If strFormat = "pdfa" OrElse strFormat = "pdf/a" Then
                m_OutputFMT = FileFormat.PdfA
            Else
                If strFormat = "doc" Then
                    m_OutputFMT = FileFormat.Doc
                Else
                    m_OutputFMT = FileFormat.Pdf
                End If
            End If
        End If

        m_sOutputFilePath = oCP.GetFeatureValue("-outfile", "")
        m_bOwervriteExistingFile = oCP.GetBooleanFeatureValue("-overwrite", False)

        'Content optimization
        m_bSkipComments = oCP.GetBooleanFeatureValue("-skipcomments", False)
        m_bUpdateFields = oCP.GetBooleanFeatureValue("-updatefields", False)

        ' Only a known verb makes loading succeed, although all fields above are filled either
        ' way.
        Select Case m_sHelperAction
            Case m_sPRINT, m_sGETINFO, m_sCONVERT
                WordHelperLoadCMD = True
        End Select

        If WordHelperLoadCMD Then
            SpannedMsgToLog("WordHelperLoadCMD() succeed.")
        Else
            ErrorMsgToLog("WordHelperLoadCMD() failed.")
        End If
    End Function

    ''' <summary>
    ''' Handed to GetCOMServerObject as the way to shut Word down. It reports True whenever Quit
    ''' returns; an exception from Quit propagates to the caller.
    ''' </summary>
    Public Function WordQuit(ByVal oApp As Object) As Boolean

        oApp.Quit()
        SpannedMsgToLog("WordQuit() function succeed.")
        WordQuit = True

    End Function

    ''' <summary>
    ''' Returns False instead of throwing, so that OpenWordFile can retry activation in a loop.
    ''' </summary>
    Public Function ActivateDOC(ByRef WordDoc) As Boolean
        Try
            SpannedMsgToLog("ActivateDOC(): try activate the document.")
            WordDoc.Activate()
        Catch ex As Exception
            ErrorMsgToLog("ActivateDOC(): document activation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try
        SpannedMsgToLog("ActivateDOC() succed.")
        Return True

    End Function

    ''' <summary>
    ''' Scans the whole file for every charset= declaration. It returns the UTF-8 code page only
    ''' when exactly one distinct charset is found and it reads utf-8 ignoring case. Several
    ''' distinct charsets, no declaration, or a single other charset give -1, which OpenWordFile
    ''' reads as "pass no encoding".
    ''' </summary>
    Public Function GetMHTEncoding(ByVal sFile As String) As Integer

        Dim sContent As String = System.IO.File.ReadAllText(sFile) & ControlChars.Cr
        Dim sCharsetKey As String = "charset="
        Dim nPos As Integer
        Dim saQoute() As Char = New Char() {""""c}
        ' A value ends at the first CR, comma, semicolon, '>' or ')'. A CRLF line therefore ends
        ' at its CR, and charset=utf-8; ends before the semicolon.
        Dim saValueEnds() As Char = New Char() {ControlChars.Cr, ","c, ";"c, ">"c, ")"c}
        Dim charset As String
        Dim charsets As Hashtable = New Hashtable
        Dim nKey As Integer = 0
        While True

            nPos = sContent.IndexOf(sCharsetKey)
            If nPos < 0 Then
                Exit While
            Else
                ' Cutting the text just past the key lets the next IndexOf find the following
                ' declaration; the loop ends when no key is left.
                sContent = sContent.Substring(nPos + sCharsetKey.Length)
                ' A value at the very end of the file ends at the CR added after the content.
                charset = sContent.Substring(0, sContent.IndexOfAny(saValueEnds))
                ' Surrounding double quotes are removed, so charset="utf-8" and charset=utf-8 give
                ' the same key.
                charset = charset.Trim(saQoute)
                Try
                    ' An exact repeat throws on Add and is skipped by the Catch, so two "utf-8"
                    ' declarations leave the count at 1 and give 65001. Hashtable keys are
                    ' case-sensitive, so "UTF-8" and "utf-8" together count as two and return -1
                    ' at once.
                    charsets.Add(charset, charset)
                    If 1 < charsets.Count Then
                        Return -1
                    End If
                Catch ex As Exception
                    Continue While
                End Try
            End If
        End While

        If 1 = charsets.Count Then
            For Each entry As DictionaryEntry In charsets
                If entry.Value().ToLower = "utf-8" Then
                    Return msoEncodingUTF8
                End If
            Next
            GetMHTEncoding = -1
        Else
            GetMHTEncoding = -1
        End If

    End Function

    ''' <summary>
    ''' Opens the file into WordDoc, first with OpenNoRepairDialog and, if that throws, with Open.
    ''' On return, bOpenNoRepairDialog tells the caller which method succeeded. It then waits for
    ''' activation, applies the optional field update and comment removal, hides the window and
    ''' marks the document saved. Only open or activation failures return False.
    ''' </summary>
    Public Function OpenWordFile(ByRef WordApp As Object, ByVal sProcessableDocument As String,
                                 ByVal sPassword As String, ByRef WordDoc As Object,
                                 ByRef bOpenNoRepairDialog As Boolean) As Boolean

        SpannedMsgToLog("OpenWordFile() begins")

        ' -1 means the open calls below pass no Encoding argument.
        Dim nEncoding As Integer = -1
        If GetFileExt(sProcessableDocument).ToLower = ".mht" Then
            nEncoding = GetMHTEncoding(sProcessableDocument)
        End If

        ' Example: an empty mail header with both flags False opens read-only; setting any one of
        ' them opens read-write.
        Dim bReadOnly As Boolean = (0 = m_sMailHeader.Length) And (Not m_bSkipComments) And (Not m_bUpdateFields)

        'We are trying to open the document
        Dim nAttempts As Integer
        Try
            ' The throw lands in the outer Catch, which uses Open() and sets the flag to False, so
            ' a caller can ask for Open() directly by passing False.
            If (Not bOpenNoRepairDialog) Then
                Throw New Exception("OpenWordFile(,,,, bOpenNoRepairDialog = FALSE) -> Go use Open() instead of OpenNoRepairDialog()!")
            End If

            SpannedMsgToLog("OpenWordFile(): Attempt to open file '" & sProcessableDocument & "'. bReadOnly = " & bReadOnly.ToString)
            If -1 <> nEncoding Then
                ' Positional arguments in Word's order: FileName, ConfirmConversions False,
                ' ReadOnly, AddToRecentFiles False and PasswordDocument, with the encoding in the
                ' eleventh position. The Else branch leaves that position empty.
                WordDoc = WordApp.Documents.OpenNoRepairDialog(sProcessableDocument,
                                                       False, bReadOnly,
                                                       False, m_sPassword,
                                                       , , , , ,
                                                       nEncoding,
                                                       False, True, , True, )
            Else
                WordDoc = WordApp.Documents.OpenNoRepairDialog(sProcessableDocument,
                                                       False, bReadOnly,
                                                       False, m_sPassword,
                                                       , , , , , ,
                                                       False, True, , True, )
            End If
            SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() succeed!")
            bOpenNoRepairDialog = True
        Catch ex As Exception
            bOpenNoRepairDialog = False
            Try
                SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() failed! Exception message: '" & ex.Message & "'. Try use Open() method. bReadOnly = " & bReadOnly.ToString)
                If -1 <> nEncoding Then
                    ' The fallback passes only FileName, ReadOnly and PasswordDocument, plus the
                    ' encoding in the eleventh position when one is known, and leaves every other
                    ' argument to Word.
                    WordDoc = WordApp.Documents.Open(sProcessableDocument,
                                                      , bReadOnly,
                                                      , m_sPassword,
                                                      ,
                                                      , , , ,
                                                      nEncoding)
                Else
                    WordDoc = WordApp.Documents.Open(sProcessableDocument,
                                                      , bReadOnly,
                                                      , m_sPassword)
                End If
                SpannedMsgToLog("OpenWordFile(): Open() succeed!")
            Catch ex1 As Exception
                ErrorMsgToLog("OpenWordFile(): '" & sProcessableDocument & "' file loading failed! Exception message: '" & ex1.Message & "'.")
                Return False
            End Try
        End Try

        'We are trying to acceess the document and force the document to be activated.
        Try
            SpannedMsgToLog("OpenWordFile(): before 'IsComObject(WordDoc)' call.")
            ' A result that is not a COM object is treated like an access failure, so the method
            ' returns False.
            If (Not System.Runtime.InteropServices.Marshal.IsComObject(WordDoc)) Then
                Throw New Exception("WordDoc is not a COM object!")
            End If
            SpannedMsgToLog("OpenWordFile(): Document is loaded: '" & sProcessableDocument & "'.")
            nAttempts = 1
            ' Activation is retried every two seconds. When the 65th attempt fails, the document
            ' is closed without saving and released, and the throw makes the method return False.
            ' That is 64 sleeps, about 128 seconds of waiting.
            Do Until ActivateDOC(WordDoc)
                If nAttempts > 64 Then
                    Try
                        WordDoc.Saved = True
                        WordDoc.Close(wdDoNotSaveChanges)
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
                    Catch ex1 As Exception
                        ErrorMsgToLog("OpenWordFile(): failed attempt in skiping Word document activation! Exception message: '" & ex1.Message & "'.")
                    End Try
                    Throw New Exception("Quantity of failed attemts of the document activations is " & nAttempts)
                Else
                    ' Reads a property of the application between attempts; the value itself is
                    ' discarded.
                    Dim x = WordApp.Version
                    System.Threading.Thread.Sleep(2000)
                    nAttempts += 1
                End If
            Loop

        Catch ex As Exception
            ErrorMsgToLog("OpenWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        ' We are updating all objects in the document
        Try
            ' Failures in this block are only logged, so a document whose fields or comments
            ' cannot be changed is still processed.
            If m_bUpdateFields Then
                SpannedMsgToLog("OpenWordFile(): Attempt to update document fields.")
                WordDoc.Fields.Update()
            End If

            If m_bSkipComments Then
                SpannedMsgToLog("OpenWordFile(): Attempt to skip comments.")
                ' Deleting comments edits the opened document, which is why bReadOnly is False
                ' whenever this flag is set.
                For Each oComment In WordDoc.Comments
                    oComment.Delete()

                Next oComment
            End If
        Catch ex As Exception
            ErrorMsgToLog("OpenWordFile(): failed attempt in updating Word document fields! Exception message: '" & ex.Message & "'.")
        End Try

        'We are changing the vidual environment
        Try
            ' Like the block above, these changes are best-effort. Setting Saved last leaves the
            ' document marked as unmodified after the edits made here.
            WordApp.ActiveWindow.Visible = False
            WordDoc.ShowGrammaticalErrors = False
            WordDoc.ShowSpellingErrors = False
            WordDoc.Saved = True
        Catch ex As Exception
            ErrorMsgToLog("OpenWordFile(): failed attempt in changing Word document features! Exception message: '" & ex.Message & "'.")
        End Try

        SpannedMsgToLog("OpenWordFile() succeed")
        Return True

    End Function

    ''' <summary>
    ''' Turns Word's major version, the text of Version before the first comma or dot, into a
    ''' release year. For example, "16.0" gives 16 and returns 2016, while an unlisted major such as
    ''' 13 returns -1. ProcessWordFile compares this year with 2007, so -1 takes the older path.
    ''' </summary>
    Public Function GetWordVersion(ByVal WordApp As Object) As Integer


        Dim nLoc = WordApp.Version.IndexOfAny(New Char() {","c, "."c})
        Dim sVersion = WordApp.Version.Substring(0, nLoc)
        Dim nVersion As Integer = Convert.ToInt32(sVersion)

        Select Case nVersion
            Case 9
                Return 2000
            Case 10
                Return 2002
            Case 11
                Return 2003
            Case 12
                Return 2007
            Case 14
                Return 2010
            Case 15
                Return 2013
            Case 16
                Return 2016
            Case Else
                Return -1
        End Select

    End Function

    ''' <summary>
    ''' Runs the chosen verb and returns whether that action reported success; failures in earlier
    ''' steps only log and leave the result False. Once Word is obtained, both the normal path and
    ''' the caught failures reach EndSub, where the printer and recent files are restored and the
    ''' COM server is released.
    ''' </summary>
    Public Function ProcessWordFile() As Boolean

        Dim WordApp As Object = Nothing
        Dim WordDoc As Object = Nothing

        Dim nWordVirsion As Integer = 0
        Dim bProccessed As Boolean = False
        Dim sInitialPrinter As String = Nothing
        Dim bVisible As Boolean = True
        Dim nReacentFilesLimit As Integer = 0
        Dim saRecentFiles As New List(Of String)

        SpannedMsgToLog("ProcessWordFile(): Attempt to process document file '" & m_sDocFile & "'.")
        ' The actions work on the path returned by GetProcessableDocumentFile, while m_sDocFile
        ' keeps the source path as given.
        Dim sProcessableDocument As String = GetProcessableDocumentFile(m_sDocFile)

        'Opening Word application and the document
        Try
            ' ReleaseCOMServerObject near the end of this method is the matching release for this
            ' call.
            WordApp = GetCOMServerObject("Word.Application", AddressOf WordQuit)
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): 'Word.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Try
            ' The current printer is remembered because print and info change the application's
            ' ActivePrinter; it is put back at EndSub.
            sInitialPrinter = WordApp.ActivePrinter
            SpannedMsgToLog("ProcessWordFile(): WordApp.ActivePrinter = '" & sInitialPrinter & "'.")
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): Unable to read WordApp.ActivePrinter value! Exception message: '" & ex.Message & "'.")
        End Try

        nWordVirsion = GetWordVersion(WordApp)
        Try ' setting the visibility
            SpannedMsgToLog("ProcessWordFile(): MS Word " & nWordVirsion.ToString & " found.")
            ' Any other creation status leaves Word's visibility as it was.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then ' Word application is started by script
                WordApp.Visible = False
            End If

        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): FAIL in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Dim oWordOptions
        Try
            ' Every setting in this block is best-effort. The first exception skips the rest of
            ' the block, and processing continues with whatever was already applied.
            WordApp.DisplayAlerts = wdAlertsNone
            If m_bKeepRecentFiles Then
                bVisible = WordApp.DisplayRecentFiles
                nReacentFilesLimit = WordApp.RecentFiles.Maximum
                If WordApp.RecentFiles.Count > 0 Then
                    SpannedMsgToLog("ProcessWordFile(): List of recent files to save:")
                Else
                    SpannedMsgToLog("ProcessWordFile(): No recent files found.")
                End If
                For Each oFile In WordApp.RecentFiles
                    Dim sFile As String = CombinePath(oFile.Path, oFile.Name)
                    SpannedMsgToLog(sFile)
                    saRecentFiles.Add(sFile)
                Next
                WordApp.DisplayRecentFiles = False
            End If


            WordApp.FeatureInstall = 0
            WordApp.AutomationSecurity = 3

            oWordOptions = WordApp.Options

            oWordOptions.WarnBeforeSavingPrintingSendingMarkup = False
            oWordOptions.BackgroundSave = True
            oWordOptions.SavePropertiesPrompt = False
            oWordOptions.PromptUpdateStyle = False
            oWordOptions.ConfirmConversions = False

            ' Auto macros are disabled through the WordBasic object before any document is opened.
            WordApp.WordBasic.DisableAutoMacros(1)

            ' These options are set only when the version year is known and is 2007 or later.
            If 2007 <= nWordVirsion Then

                oWordOptions.DoNotPromptForConvert = True
                oWordOptions.UpdateFieldsAtPrint = False
                oWordOptions.UpdateLinksAtPrint = False

                WordApp.DisplayDocumentInformationPanel = False

            End If
            WordApp.AddIns.Unload(False) ' not sure if works for XP. (True)
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): FAIL in changing Word application preferences. Exception message: '" & ex.Message & "'.")
        End Try

        ' True asks OpenWordFile to try OpenNoRepairDialog first. OpenWordFile sets it to False
        ' when it had to fall back to Open, and that skips the DOCX round trip below.
        Dim bOpenNoRepairDialog = True
        If Not OpenWordFile(WordApp, sProcessableDocument, m_sPassword, WordDoc, bOpenNoRepairDialog) Then
            GoTo EndSub
        End If

        Dim sExtention As String = ".doc"
        Dim sConverdedCopyFile As String

        Try

            If 2007 <= nWordVirsion Then
                sExtention = ".docx"
            End If

            Select Case m_sHelperAction
                Case m_sPRINT, m_sCONVERT
                    'Converting to DOCX reduces requirements to the printer driver utilization
                    If bOpenNoRepairDialog Then

                        ' The document is saved into the helper folder under its file name plus
                        ' "(1)" and the extension, then reopened. It is saved again under its file
                        ' name plus the extension, so the action runs on that second copy. Both
                        ' names pass through CreateUnicueFileName.
                        sConverdedCopyFile = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileName(sProcessableDocument) & "(1)" & sExtention))
                        WordDoc.SaveAs(sConverdedCopyFile, 16)
                        WordDoc.Close(wdDoNotSaveChanges)
                        ' The runtime wrapper is released and the variable cleared before WordDoc
                        ' is filled again by the next open.
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
                        WordDoc = Nothing

                        If Not OpenWordFile(WordApp, sConverdedCopyFile, m_sPassword, WordDoc, bOpenNoRepairDialog) Then
                            Throw New Exception("Unable to open file '" & sConverdedCopyFile & "'")
                        End If

                        sConverdedCopyFile = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileName(sProcessableDocument) & sExtention))
                        WordDoc.SaveAs(sConverdedCopyFile, 16)
                        WordDoc.Close(wdDoNotSaveChanges)
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
                        WordDoc = Nothing


                        ' Not bOpenNoRepairDialog is False here, because this branch runs only
                        ' when the flag is True, so the first call goes straight to Open.
                        ' OpenNoRepairDialog is tried only if that call fails, and the expression
                        ' argument leaves the flag itself unchanged.
                        If Not OpenWordFile(WordApp, sConverdedCopyFile, m_sPassword, WordDoc, Not bOpenNoRepairDialog) _
                            AndAlso Not OpenWordFile(WordApp, sConverdedCopyFile, m_sPassword, WordDoc, bOpenNoRepairDialog) Then
                            Throw New Exception("Unable to open file '" & sConverdedCopyFile & "'")
                        End If

                    End If

            End Select

            ' Each step of the mail header has its own Try, so a failure in one step still lets
            ' the later steps and the action run.
            If 0 < m_sMailHeader.Length Then
                Try
                    ' SplitTable is called until the selection contains no tables; an exception
                    ' ends the loop and is only logged.
                    Do While WordApp.Selection.Tables.Count > 0
                        WordApp.Selection.SplitTable()
                    Loop
                Catch ex As Exception
                    SpannedMsgToLog("ProcessWordFile(): WordApp.Selection.Tables exception: " & ex.Message)
                End Try

                Dim oRang As Object
                Try

                    ' An empty paragraph is inserted first, and the header text is then put in
                    ' front of it at position 0. The header therefore becomes its own 10-point
                    ' paragraph ahead of the original content.
                    oRang = WordDoc.Range(Start:=0, [End]:=0)
                    oRang.Font.Size = 10
                    oRang.Text = vbCrLf

                Catch ex As Exception
                    SpannedMsgToLog("ProcessWordFile(): exception in adding mailing helper: " & ex.Message)
                End Try

                Try
                    oRang = WordDoc.Range(Start:=0, [End]:=0)
                    oRang.Font.Size = 10
                    oRang.Text = m_sMailHeader
                    ' Selecting the header lets the border step below work through
                    ' WordApp.Selection.
                    oRang.Select()

                Catch ex As Exception
                    SpannedMsgToLog("ProcessWordFile(): exception in adding mailing helper: " & ex.Message)
                End Try

                Dim oBorders As Object
                Try
                    oBorders = WordApp.Selection.Borders(-3)
                    ' The border takes Word's default line style, width and colour from the
                    ' application options.
                    oBorders.LineStyle = WordApp.Options.DefaultBorderLineStyle
                    oBorders.LineWidth = WordApp.Options.DefaultBorderLineWidth
                    oBorders.Color = WordApp.Options.DefaultBorderColor
                    oBorders = Nothing

                Catch ex As Exception
                    SpannedMsgToLog("ProcessWordFile(): exception in adding border under mailing helper: " & ex.Message)
                End Try

            End If

            'Processing the document
            Select Case m_sHelperAction

                ' Only one action runs, and its Boolean becomes the method's result; an unknown
                ' verb leaves the result False.
                Case m_sPRINT
                    bProccessed = PrintWordFile(WordDoc)
                Case m_sCONVERT
                    bProccessed = ConvertWordFile(WordDoc)
                Case m_sGETINFO
                    bProccessed = GetWordFileInfo(WordDoc)
                Case Else
                    ErrorMsgToLog("ProcessWordFile() error: Invalid action name: '" & m_sHelperAction & "'!")
            End Select

            Try 'Closing processed document.
                SpannedMsgToLog("ProcessWordFile(): try close Word document.")
                ' Saved = True together with wdDoNotSaveChanges closes without writing the header
                ' or any other edits back to the file.
                WordDoc.Saved = True
                WordDoc.Close(wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
                WordDoc = Nothing
            Catch ex As Exception
                ErrorMsgToLog("ProcessWordFile(): Word document closing failed! Exception message: '" & ex.Message & "'.")
            End Try

        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
            Try 'Closing the document that the failure left open.
                ' This can throw too, for example when WordDoc was cleared before a reopen failed;
                ' that exception is logged and ignored.
                WordDoc.Close(wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
            Catch exClose As Exception
                ErrorMsgToLog("ProcessWordFile(): Word document closing failed! Exception message: '" & exClose.Message & "'.")
            End Try

        End Try

' Reached both by normal completion and by the GoTo after a failed open, so the restoring and
' releasing below run in either case.
EndSub:

        Try 'Restoring back setting changed by script
            If m_bKeepRecentFiles Then
                ' Puts back the display flag, the limit and each recorded path that were saved
                ' before processing.
                WordApp.DisplayRecentFiles = bVisible
                WordApp.RecentFiles.Maximum = nReacentFilesLimit
                If 0 < saRecentFiles.Count Then
                    SpannedMsgToLog("ProcessWordFile(): Restoring list of recent files:")
                Else
                    SpannedMsgToLog("ProcessWordFile(): No recent files to restore.")
                End If
                For Each sItem As String In saRecentFiles
                    SpannedMsgToLog(sItem)
                    WordApp.RecentFiles.Add(sItem)
                Next

            End If
            ' If reading the printer failed earlier, sInitialPrinter is still Nothing; the restore
            ' is tried anyway and any exception is logged.
            WordApp.ActivePrinter = sInitialPrinter
            SpannedMsgToLog("ProcessWordFile(): WordApp.ActivePrinter is restored to '" & sInitialPrinter & "'.")
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): Unable to restore WordApp.ActivePrinter value! Exception message: '" & ex.Message & "'.")
        End Try

        ' Runs after the restore steps, which still need WordApp.
        ReleaseCOMServerObject()

        Return bProccessed

    End Function

    ''' <summary>
    ''' Counts pages without printing. It selects the target printer so the page count reflects that
    ''' printer, repaginates, and for each requested range adds the Length of its intersection with
    ''' 1..nPages, multiplied by the copy count. For example, range 3-20 on a 10-page document
    ''' intersects as 3-10.
    ''' </summary>
    Private Function GetWordFileInfo(ByRef WordDoc As Object) As Boolean

        GetWordFileInfo = False

        Try

            SpannedMsgToLog("GetWordFileInfo(): Attempt to change 'WordDoc.Application.ActivePrinter' to: '" & m_sPrinterName & "'")
            WordDoc.Application.ActivePrinter = m_sPrinterName


            SpannedMsgToLog("GetWordFileInfo(): Attempt to call WordDoc.Repaginate()")
            WordDoc.Repaginate()

            SpannedMsgToLog("GetWordFileInfo(): Attempt to call WordDoc.ComputeStatistics(wdStatisticPages)")
            Dim nPages = WordDoc.ComputeStatistics(wdStatisticPages)

            Dim nItems As Integer = m_PagesRange.GetItemsQuantity()
            Dim nItemIdx As Integer
            For nItemIdx = 0 To nItems - 1
                ' A range lying wholly outside 1..nPages gives Nothing and adds no pages.
                Dim oWorkingRang As CWordRange = m_PagesRange.GeItem(nItemIdx).IntersectionWith(New CWordRange(CStr(1), CStr(nPages)))
                If Not IsNothing(oWorkingRang) Then
                    m_ProcessedPagesCounter += oWorkingRang.Length * m_nCopiesToPrint
                End If
            Next nItemIdx

            GetWordFileInfo = True
        Catch ex As Exception
            ErrorMsgToLog("GetWordFileInfo(): failed attempt in getting to Word document info! Exception message: '" & ex.Message & "'.")
        End Try

    End Function

    ''' <summary>
    ''' Prints the document once on m_sPrinterName, with all ranges joined into one page string, and
    ''' counts the pages it covers. It returns False without printing when copies is below 1, when
    ''' the printer cannot be selected, or when there are no ranges. A failed paper-size lookup only
    ''' drops the fit-to-page size.
    ''' </summary>
    Private Function PrintWordFile(ByRef WordDoc As Object) As Boolean

        PrintWordFile = False

        Dim twipsPaperWidth As Integer = -1
        Dim twipsPaperHeight As Integer = -1

        If m_nCopiesToPrint < 1 Then
            ErrorMsgToLog(" PrintWordFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        Try

            WordDoc.Application.ActivePrinter = m_sPrinterName
            SpannedMsgToLog(" PrintWordFile(): New ActivePrinter value is: '" + WordDoc.Application.ActivePrinter + "'.")

        Catch ex As Exception
            ErrorMsgToLog(" PrintWordFile(): ActivePrinter value changing failed! Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        'Getting printer dependent page dimensions
        Try
            ' The printer's selected paper width and height are converted from inches to twips for
            ' PrintOut. A value of -1 in either one means PrintOut is called without a paper size.
            If m_bFitPagesToPrinterPageSize Then
                Dim oPrinterInfo As New CPrinterInfo
                twipsPaperWidth = oPrinterInfo.InchesToTwips(oPrinterInfo.GetSelectedPaperWidth(m_sPrinterName))
                twipsPaperHeight = oPrinterInfo.InchesToTwips(oPrinterInfo.GetSelectedPaperHeight(m_sPrinterName))
                SpannedMsgToLog(" PrintWordFile(): twipsPaperWidth = " & twipsPaperWidth & ", twipsPaperHeight = " & twipsPaperHeight)
            End If
        Catch ex As Exception
            ErrorMsgToLog(" PrintWordFile(): Twips page size request failed! Exception message = '" & ex.Message & "'.")
            twipsPaperWidth = -1
            twipsPaperHeight = -1
        End Try

        Try


            Dim sRanges As String = ""

            Dim nRnageQnty As Integer = m_PagesRange.GetItemsQuantity()
            If 0 < nRnageQnty Then
                Dim nPrintRangeType As Integer = wdPrintRangeOfPages

                Dim nRangeNumb As Integer
                Dim sFromPage As String
                Dim sToPage As String
                Dim oCurrentRang As CWordRange

                ' Each range becomes text such as "5" or "2-7", and ranges are joined by commas. A
                ' last value of "-1" is written as 999999 so an open range runs to the end of the
                ' document; ranges 2-4 and 7 to -1 produce "2-4,7-999999".
                For nRangeNumb = 0 To nRnageQnty - 1
                    oCurrentRang = m_PagesRange.GeItem(nRangeNumb)
                    sFromPage = oCurrentRang.m_sFirst
                    sToPage = oCurrentRang.m_sLast

                    If "-1" = sToPage Then
                        sToPage = 999999.ToString
                    End If
                    If 0 < sRanges.Length Then
                        sRanges = sRanges & ","
                    End If
                    If sFromPage = sToPage Then
                        sRanges = sRanges & sFromPage
                    Else
                        sRanges = sRanges & sFromPage & "-" & sToPage
                    End If
                    ' A range from 0 to an open end switches the whole call to printing the entire
                    ' document; the page string is still built and passed.
                    If "0" = sFromPage And 999999.ToString = sToPage Then
                        nPrintRangeType = wdPrintAllDocument
                    End If

                    Try
                        ' The page count is computed again for each range. A counting failure is
                        ' logged and does not stop printing.
                        Dim nPages = WordDoc.ComputeStatistics(wdStatisticPages)
                        Dim oWorkingRang As CWordRange = (New CWordRange(sFromPage, sToPage)).IntersectionWith(New CWordRange(CStr(1), CStr(nPages)))
                        If Not IsNothing(oWorkingRang) Then
                            m_ProcessedPagesCounter += oWorkingRang.Length * m_nCopiesToPrint
                        End If
                    Catch ex As Exception
                        ErrorMsgToLog(" PrintWordFile(): Unable to calculate processed pages quantity! Exception message = '" & ex.Message & "'.")
                    End Try
                Next nRangeNumb

                ' Both calls pass Background False, the range type, the copies, the page string
                ' and the collate flag in fixed positions. The second form adds the paper width
                ' and height in twips as two extra trailing arguments.
                If (-1 = twipsPaperWidth) Or (-1 = twipsPaperHeight) Then
                    SpannedMsgToLog(" PrintWordFile(): try call PrintOut( False, , " & nPrintRangeType & ", , , , , " & m_nCopiesToPrint & ", '" & sRanges & "', , , " & m_bCollatePrintedCopies & ", , , 1, 1 )")
                    WordDoc.PrintOut(False, , nPrintRangeType, , , , , m_nCopiesToPrint, sRanges, , , m_bCollatePrintedCopies, , , 1, 1)
                Else
                    SpannedMsgToLog(" PrintWordFile(): try call PrintOut( False, , " & nPrintRangeType & ", , , , , " & m_nCopiesToPrint & ", '" & sRanges & "', , , " & m_bCollatePrintedCopies & ", , , 1, 1, " & twipsPaperWidth & ", " & twipsPaperHeight & " )")
                    WordDoc.PrintOut(False, , nPrintRangeType, , , , , m_nCopiesToPrint, sRanges, , , m_bCollatePrintedCopies, , , 1, 1, twipsPaperWidth, twipsPaperHeight)
                End If

                PrintWordFile = True
                SpannedMsgToLog(" PrintWordFile(): PrintOut succeed")

            Else
                ErrorMsgToLog(" PrintWordFile(): Document printing failed! No page ranges to print!")
            End If

        Catch ex As Exception
            PrintWordFile = False
            ErrorMsgToLog(" PrintWordFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try

    End Function

    ''' <summary>
    ''' Exports once for each range, all to the same m_sOutputFilePath. The result is True if any
    ''' export succeeded, even when others failed, unless an exception ends the loop. Pages are
    ''' counted for each successful range without the copies factor.
    ''' </summary>
    Private Function ConvertWordFile(ByRef WordDoc As Object) As Boolean

        ConvertWordFile = False

        Try
            Dim nRnageQnty As Integer = m_PagesRange.GetItemsQuantity()
            If 0 < nRnageQnty Then
                Dim nRangeNumb As Integer
                Dim oCurrentRang As CWordRange
                For nRangeNumb = 0 To nRnageQnty - 1
                    oCurrentRang = m_PagesRange.GeItem(nRangeNumb)

                    SpannedMsgToLog(" ConvertWordFile(): try call ExportWordFile()")
                    ' m_sFirst and m_sLast are strings; they are converted to Long for
                    ' ExportWordFile's ByVal parameters.
                    If ExportWordFile(WordDoc, oCurrentRang.m_sFirst, oCurrentRang.m_sLast) Then
                        ConvertWordFile = True
                        Dim nPages = WordDoc.ComputeStatistics(wdStatisticPages)
                        Dim oRang As CWordRange = oCurrentRang.IntersectionWith(New CWordRange(CStr(1), CStr(nPages)))
                        If Not IsNothing(oRang) Then m_ProcessedPagesCounter += oRang.Length()
                        SpannedMsgToLog(" ConvertWordFile(): ExportWordFile() succeed")
                    Else
                        ErrorMsgToLog(" ConvertWordFile(): ExportWordFile() failed!")
                        Continue For
                    End If
                Next nRangeNumb

            Else
                ErrorMsgToLog(" ConvertWordFile(): Document converting failed! No page ranges to convert!")
            End If

        Catch ex As Exception
            ConvertWordFile = False
            ErrorMsgToLog(" ConvertWordFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try

    End Function

    ''' <summary>
    ''' Writes the export into the helper folder and then copies it to the requested output path,
    ''' returning CopyFile's result. A failed export removes the helper-folder file and returns
    ''' False.
    ''' </summary>
    Private Function ExportWordFile(ByRef WordDoc As Object, ByVal nStart As Long, ByVal nEnd As Long) As Boolean

        Dim bResult As Boolean = False
        Dim iwdExportFormat As Integer = wdExportFormatPDF
        Dim bIncludeDocProps As Boolean = False
        ExportWordFile = False

        Dim sOut As String = m_sOutputFilePath

        ' The helper-folder file name is always passed through CreateUnicueFileName; the
        ' destination is passed through it only when overwriting is off.
        If Not m_bOwervriteExistingFile Then
            sOut = CreateUnicueFileName(sOut)
        End If
        '...so we prepare actual location
        Dim sActualOutFile As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileNameExt(sOut)))

        Select Case m_OutputFMT
            Case FileFormat.PdfA
                bIncludeDocProps = True
            Case FileFormat.Xps
                iwdExportFormat = wdExportFormatXPS
        End Select
        Try
            ' Doc output ignores the page range and saves the whole document with SaveAs.
            If m_OutputFMT = FileFormat.Doc Then
                WordDoc.SaveAs(sActualOutFile)
            Else
                ' 0 to -1 exports the whole document. Any other range exports From/To, with the
                ' start raised to at least 1 and an open end mapped to 999999. For example, 0 to 5
                ' exports pages 1 to 5, and 3 to -1 exports pages 3 to 999999.
                If 0 = nStart And -1 = nEnd Then
                    SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & sActualOutFile & "', " & iwdExportFormat & ", False ," & wdExportOptimizeForPrint & ", " & wdExportAllDocument & ", , , " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & ", True, True, " & bIncludeDocProps & ")")
                    WordDoc.ExportAsFixedFormat(sActualOutFile, iwdExportFormat, False, wdExportOptimizeForPrint, wdExportAllDocument, , , wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bIncludeDocProps)
                Else
                    nStart = CMath.Maximum(1, nStart)
                    If -1 = nEnd Then
                        nEnd = 999999
                    End If
                    SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & sActualOutFile & "', " & iwdExportFormat & ", False ," & wdExportOptimizeForPrint & ", " & wdExportFromTo & ", " & nStart & ", " & nEnd & ", " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & ", True, True, " & bIncludeDocProps & ")")
                    WordDoc.ExportAsFixedFormat(sActualOutFile, iwdExportFormat, False, wdExportOptimizeForPrint, wdExportFromTo, nStart, nEnd, wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bIncludeDocProps)
                End If
            End If
            bResult = True
        Catch ex As Exception
            ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
            Call RemoveFile(sActualOutFile)
            Return False
        End Try

        If bResult Then
            SpannedMsgToLog("  ExportWordFile(): Document is exported to '" & sActualOutFile & "' (" & GetFileLength(sActualOutFile).ToString() & " bytes).")
            bResult = CopyFile(sActualOutFile, sOut)
        Else
            ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!'")
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Replaces every occurrence of the secret with ***. String.Replace throws on an empty search
    ''' value, so empty text or an empty secret returns the text unchanged.
    ''' </summary>
    Private Function HideSecret(ByVal sText As String, ByVal sSecret As String) As String

        If String.IsNullOrEmpty(sText) OrElse String.IsNullOrEmpty(sSecret) Then
            Return sText
        End If
        Return sText.Replace(sSecret, "***")

    End Function

End Class
