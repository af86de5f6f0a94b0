/*
 * Runs one OneNote job driven by command-line options. OneNoteHelperLoadCMD reads the options into
 * public fields, and ProcessOneNoteFile reads those fields, so it must run second.
 * ProcessOneNoteFile opens the source through the OneNote COM server, hides its window and
 * publishes the page: a convert publishes in the requested format, and a print publishes a
 * temporary .doc. The COM instance is released before the follow-up step. A convert then moves the
 * published file to the requested path, and a print hands the .doc and the print settings to
 * CWordProcessor.
 */
#region [ Using ]

using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.OneNote;

#endregion

namespace OneNoteHelper
{
    class COneNoteProcessor : CCommon
    {
        /// <summary>
        /// Passed to the base constructor as this helper's identifier.
        /// </summary>
        const string m_sHelperID = "OneNoteHelper"; // The registered Helper ID.
        #region [ Os specific funcctions ]
        #region [ GetParent ]
        [DllImport("user32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        public static extern IntPtr GetParent(IntPtr hWnd);
        #endregion
        #region [ ShowWindow ]
        /// <summary>
        /// Members are cast to int and passed as the nCmdShow argument of ShowWindow; Maximize and
        /// ShowMaximized share the value 3.
        /// </summary>
        public enum ShowWindowCommands
        {
            Hide = 0,
            Normal = 1,
            ShowMinimized = 2,
            Maximize = 3,
            ShowMaximized = 3,
            ShowNoActivate = 4,
            Show = 5,
            Minimize = 6,
            ShowMinNoActive = 7,
            ShowNA = 8,
            Restore = 9,
            ShowDefault = 10,
            ForceMinimize = 11
        }
        [DllImport("user32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        static extern int ShowWindow(IntPtr handle, int nCmdShow);
        #endregion
        #endregion [ Os specific funcctions ]
        #region [ Enum PublishFormat ]
        /// <summary>
        /// Each member is cast straight to the interop PublishFormat in the Publish call, so its
        /// number has to equal the matching interop member's value.
        /// </summary>
        public enum PublishFormat
        {
            PDF = 3,
            XPS = 4,
            DOC = 5
        }
        #endregion
        private Application m_OneNoteApp;
        public string m_sPrinterName;
        public int m_nCopiesToPrint;
        /// <summary>
        /// Stays typed as object even though it only receives booleans here, and is copied
        /// unchanged into CWordProcessor when printing.
        /// </summary>
        public object m_bCollatePrintedCopies;
        /// <summary>
        /// On print, this collection instance is handed to CWordProcessor by reference, not copied.
        /// </summary>
        public CWordRangesCollection m_PagesRange;
        public object m_bFitPagesToPrinterPageSize;
        public string m_sOutputFilePath;
        public bool m_bOwervriteExistingFile;
        public PublishFormat m_OutputFMT;
        public string m_sDocFile;

        /// <summary>
        /// OneNoteHelperLoadCMD overwrites these defaults; for example, copies start at 0 here but
        /// become 1 when -copies is absent.
        /// </summary>
        public COneNoteProcessor()
            : base(m_sHelperID)
        {
            m_OneNoteApp = null;
            m_sPrinterName = null;
            m_nCopiesToPrint = 0;
            m_bCollatePrintedCopies = true;
            m_PagesRange = new CWordRangesCollection();
            m_bFitPagesToPrinterPageSize = false;
            m_sOutputFilePath = null;
            m_bOwervriteExistingFile = true;
            m_OutputFMT = COneNoteProcessor.PublishFormat.PDF;
        }

        /// <summary>
        /// Handed to GetCOMServerObject as the COMServerQuit callback; it ignores oApp, only logs,
        /// and always reports success.
        /// </summary>
        public bool OneNoteQuit(object oApp)
        {
            SpannedMsgToLog("OneNoteQuit() function succeed.");
            return true;
        }

        public bool OneNoteHelperLoadCMD()
        {
            CCmdLineParser cmd = new CCmdLineParser(Environment.GetCommandLineArgs());

            // Set before any SpannedMsgToLog call so that the command line and parsed features
            // logged below reach the chosen log.
            SetLogFilePath(cmd.GetFeatureValue("-log", "no"));

            SpannedMsgToLog("OneNoteHelperLoadCMD() begins");
            SpannedMsgToLog("OneNoteHelperLoadCMD() command line: "+cmd.GetCommandLine());
            SpannedMsgToLog("OneNoteHelperLoadCMD() parsed features list: "+cmd.GetFeaturesList());
            
            m_sHelperAction = cmd.GetFeatureValue("-verb", "");

            m_sDocFile = cmd.GetFeatureValue("-src", "");

            // Lowercased so matching ignores case: "-outfmt XPS" gives XPS and "Doc" gives DOC,
            // while any other value, such as "html", or a missing option falls back to PDF.
            string sOutputFMT = cmd.GetFeatureValue("-outfmt", "pdf").ToLower();
            if (sOutputFMT == "xps")
            {
                m_OutputFMT = PublishFormat.XPS;
            }
            else
            {
                if (sOutputFMT == "doc")
                {
                    m_OutputFMT = PublishFormat.DOC;
                }
                else
                {
                    m_OutputFMT = PublishFormat.PDF;
                }
            }

            m_sOutputFilePath = cmd.GetFeatureValue("-outfile", "");

            m_bOwervriteExistingFile = cmd.GetBooleanFeatureValue("-overwrite", false);

            m_sPrinterName = cmd.GetFeatureValue("-prn", "");

            m_nCopiesToPrint = cmd.GetIntegerFeatureValue("-copies", 1);

            m_bCollatePrintedCopies = cmd.GetBooleanFeatureValue("-collate", true);

            // Adds to the existing collection rather than replacing it; without -prange the text
            // "all" is added.
            m_PagesRange.Add(cmd.GetFeatureValue("-prange", "all"));

            m_bFitPagesToPrinterPageSize = cmd.GetBooleanFeatureValue("-fit2prn", false);

            SpannedMsgToLog("OneNoteHelperLoadCMD() succeed.");
            return true;
        }

        public bool ProcessOneNoteFile()
        {
            bool functionReturnValue = false;

            string sNotePageToPublishID = string.Empty;

            // To prevent m_sOutputFilePath from being changed by code below:
            string sOutputFilePath = this.m_sOutputFilePath;

            SpannedMsgToLog("ProcessOneNoteFile(): Attempt to process document file '" + this.m_sDocFile + "'.");
            // The returned path is what OpenHierarchy opens and what names the print temp file,
            // while m_sDocFile is passed by reference and used only in log messages afterwards.
            string sProccessableDocumentFile = GetProcessableDocumentFile(ref this.m_sDocFile);
            // Create the OneNote instance:
            try
            {
                string lstrCOMServerName = "OneNote.Application";
                // If creation fails, the method returns false before any COM object exists that
                // would need releasing.
                this.m_OneNoteApp = (Microsoft.Office.Interop.OneNote.Application) this.GetCOMServerObject( ref lstrCOMServerName, new CCommon.COMServerQuit(OneNoteQuit));
            } catch(Exception ex)
            {
                this.ErrorMsgToLog( ("ProcessOneNoteFile(): 'OneNote.Application' instance creation failed! Exception message: '" + ex.Message) + "'." );

                return false;
            }
            
            // Get the Page_ID:
            try
            {
                SpannedMsgToLog("ProcessOneNoteFile(): Attempt to OpenHierarchy ('" + m_sDocFile + "')");
                // The ID written to sNotePageToPublishID is the target for both NavigateTo and
                // Publish below.
                m_OneNoteApp.OpenHierarchy(sProccessableDocumentFile, string.Empty, out sNotePageToPublishID);
            }
            catch(Exception exOpenHierarchy)
            {
                ErrorMsgToLog("ProcessOneNoteFile(): Error in function 'onApplication.OpenHierarchy(...)', error message = '" + exOpenHierarchy.Message+"'");
                // The COM server is released before the early return so no OneNote instance is
                // left held.
                ReleaseCOMServerObject();
                return false;
            }

            try
            {
                SpannedMsgToLog("ProcessOneNoteFile(): Attempt to call NavigateTo (...)");
                m_OneNoteApp.NavigateTo(sNotePageToPublishID, "", true);
                // The checked cast throws OverflowException if the handle exceeds long.MaxValue,
                // which the catch below turns into a logged error.
                IntPtr lParentHWnd = GetParent((IntPtr)checked((long)m_OneNoteApp.Windows.CurrentWindow.WindowHandle));
                IntPtr lHWnd = GetParent(lParentHWnd);
                // The window handle is walked up two parent levels before hiding, so the top-level
                // OneNote frame is hidden, not just the page pane.
                ShowWindow(lHWnd, (int)ShowWindowCommands.Hide);
            }
            catch (Exception exNavigateTo)
            {
                // Navigation or hiding failures are only logged; publishing is still attempted.
                ErrorMsgToLog("ProcessOneNoteFile(): Error in function 'onApplication.NavigateTo(...)', error message = '" + exNavigateTo.Message + "'");
            }

            // Create, clean-up and get target file name.
            string sOutputFileName = null;

            if (m_sHelperAction == m_sCONVERT)
            {
                #region [ CONVERT code ]
                // With overwrite on, any existing file at the requested path is deleted before a
                // file name is chosen.
                if (m_bOwervriteExistingFile)
                {
                    RemoveFile(ref sOutputFilePath);
                }

                sOutputFileName = CreateUnicueFileName(ref sOutputFilePath, true);
                #endregion
            }
            else
            {
                if (m_sHelperAction == m_sPRINT)
                {
                    #region [ PRINT code ]
                    // Printing always publishes as DOC, ignoring -outfmt, because the result is
                    // printed through CWordProcessor.
                    m_OutputFMT = PublishFormat.DOC;
                    // The temporary file goes into the helper folder, named from the source file
                    // name plus ".doc".
                    string sDocTmp = CombinePath(GetHelperFolderPath(), GetFileName(ref sProccessableDocumentFile) + ".doc");

                    sOutputFileName = CreateUnicueFileName(ref sDocTmp, true);
                    #endregion
                }
            }

            // Convert or print the one-note page:
            try
            {
                // Deletes any file already at the chosen name before Publish writes it.
                RemoveFile(ref sOutputFileName);
                SpannedMsgToLog("ProcessOneNoteFile(): Attempt to Publish ('" + sOutputFileName + "')");
                m_OneNoteApp.Publish(sNotePageToPublishID, sOutputFileName, (Microsoft.Office.Interop.OneNote.PublishFormat)m_OutputFMT);
            }
            catch (Exception exPublish)
            {
                // Publish errors are only logged; a convert still goes on to MoveFile, whose
                // result becomes the return value.
                ErrorMsgToLog("ProcessOneNoteFile(): Error in function 'onApplication.Publish(...)', error message = '" + exPublish.Message + "'");
            }


            // Release the current OneNote instance:
            ReleaseCOMServerObject();

            // OneNote object is released, now execute an additional work, if needed:
            if (m_sHelperAction == m_sCONVERT)
            {
                #region [ Move the target file to the needed directory ]
                // For a convert, the outcome is decided by this move; when the verb matches
                // neither convert nor print, the method returns false.
                functionReturnValue = MoveFile(ref sOutputFileName, ref sOutputFilePath);
                #endregion
            }
            else if (m_sHelperAction == m_sPRINT)
            {
                // A second helper prints the published .doc, using the same log path and the print
                // settings read from the command line.
                CWordProcessor wordFile = new CWordProcessor();
                wordFile.SetLogFilePath(GetLogPath());
                wordFile.m_sHelperAction = m_sPRINT;
                wordFile.m_sDocFile = sOutputFileName;
                wordFile.m_sPassword = "";
                wordFile.m_sPrinterName = m_sPrinterName;
                wordFile.m_nCopiesToPrint = m_nCopiesToPrint;
                wordFile.m_bCollatePrintedCopies = m_bCollatePrintedCopies;
                wordFile.m_PagesRange = m_PagesRange;
                wordFile.m_bFitPagesToPrinterPageSize = m_bFitPagesToPrinterPageSize;

                functionReturnValue = wordFile.ProcessWordFile();

                // Clean runs only after printing, and the page count is then copied back so this
                // processor reports it.
                wordFile.Clean();
                m_ProcessedPagesCounter = wordFile.m_ProcessedPagesCounter;
            }

            // Return the result:
            return functionReturnValue;
        }
    }
}
