/*
 * Loads the command-line options, runs the OneNote job only if loading succeeds, and passes the
 * result to CloseHelperApp.
 */
using System;

namespace OneNoteHelper
{
    sealed class Module1
    {
        [STAThread]
        public static void Main()
        {
            COneNoteProcessor oneNoteFile = new COneNoteProcessor();

            if (oneNoteFile.OneNoteHelperLoadCMD())
            {
                oneNoteFile.CloseHelperApp(oneNoteFile.ProcessOneNoteFile());
            }
            else
            {
                oneNoteFile.CloseHelperApp(false);
            }

        }
    }
}
