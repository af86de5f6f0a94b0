// A plain stand-in for the host program's interop assembly (Microsoft.Office.Interop.OneNote),
// with only the members 001_OneNoteHelper/src/COneNoteProcessor.cs uses. It renders nothing: an
// opened page file gets an id, and Publish writes the format's name and the page's content to
// the target file.

using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.OneNote
{
    public enum PublishFormat
    {
        Pdf = 3,
        Xps = 4,
        Doc = 5
    }

    public interface IApplication
    {
        void OpenHierarchy(string bstrPath, string bstrRelativeToObjectID, out string pbstrObjectID);
        void NavigateTo(string bstrHierarchyObjectID, string bstrObjectID, bool fNewWindow);
        Windows Windows { get; }
        void Publish(string bstrHierarchyID, string bstrTargetFilePath, PublishFormat pfPublishFormat);
    }

    public class Window
    {
        public ulong WindowHandle { get; internal set; }
    }

    public class Windows
    {
        public Window CurrentWindow { get; internal set; }
    }

    [ProgId("OneNote.Application")]
    public class Application : IApplication
    {
        private readonly Dictionary<string, string> m_Pages = new Dictionary<string, string>();
        private readonly Windows m_Windows = new Windows();

        public Windows Windows => m_Windows;

        public void OpenHierarchy(string bstrPath, string bstrRelativeToObjectID, out string pbstrObjectID)
        {
            if (!File.Exists(bstrPath))
            {
                throw new FileNotFoundException("The page file '" + bstrPath + "' does not exist.", bstrPath);
            }
            pbstrObjectID = "{" + Guid.NewGuid().ToString().ToUpper() + "}";
            m_Pages[pbstrObjectID] = bstrPath;
        }

        public void NavigateTo(string bstrHierarchyObjectID, string bstrObjectID, bool fNewWindow)
        {
            // Only the hierarchy id is checked here. The object id is ignored and no page is
            // shown, unlike OneNote, which navigates to the page.
            GetPagePath(bstrHierarchyObjectID);
            if (fNewWindow || m_Windows.CurrentWindow == null)
            {
                // The handle is just the current count of opened pages, not a real window handle
                // as OneNote returns.
                m_Windows.CurrentWindow = new Window { WindowHandle = (ulong)m_Pages.Count };
            }
        }

        public void Publish(string bstrHierarchyID, string bstrTargetFilePath, PublishFormat pfPublishFormat)
        {
            string sPage = GetPagePath(bstrHierarchyID);
            using (FileStream oTarget = new FileStream(bstrTargetFilePath, FileMode.Create))
            {
                byte[] aHeader = System.Text.Encoding.ASCII.GetBytes(pfPublishFormat + Environment.NewLine);
                oTarget.Write(aHeader, 0, aHeader.Length);
                byte[] aPage = File.ReadAllBytes(sPage);
                oTarget.Write(aPage, 0, aPage.Length);
            }
        }

        private string GetPagePath(string sID)
        {
            if (!m_Pages.TryGetValue(sID ?? "", out string sPath))
            {
                throw new ArgumentException("No page with the id '" + sID + "' is open.");
            }
            return sPath;
        }
    }
}
