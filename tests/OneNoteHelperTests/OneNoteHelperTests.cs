using System.IO;
using Xunit;

namespace OneNoteHelperTests
{
    /// <summary>
    /// OneNoteHelper.exe started as a process for its convert and print jobs.
    /// </summary>
    public class OneNoteHelperTests
    {
        [Fact]
        public void ConvertPublishesTheChosenFormat()
        {
            OneNoteRun oRun = new OneNoteRun();
            // The stand-in writes the publish format's name on the target's first line; any
            // -outfmt other than xps or doc gives PDF.
            foreach (string[] saCase in new[] { new[] { "pdf", "Pdf" }, new[] { "XPS", "Xps" }, new[] { "doc", "Doc" }, new[] { "png", "Pdf" } })
            {
                string sTarget = oRun.PathOf("page." + saCase[0]);
                oRun.Run("-verb", "convert", "-src", oRun.m_sPage, "-outfmt", saCase[0], "-outfile", sTarget);
                Assert.Equal(0, oRun.m_nExitCode);
                // A successful convert logs a data block reporting PagesCount=0.
                Assert.Contains("<!--data-->\r\nPagesCount=0\r\n<!--/data-->", oRun.m_sLog);
                Assert.Equal(new[] { saCase[1], "Meeting notes" }, File.ReadAllLines(sTarget));
            }
        }

        [Fact]
        public void ConvertKeepsOrReplacesAnExistingTarget()
        {
            OneNoteRun oRun = new OneNoteRun();
            string sTarget = oRun.PathOf("page.pdf");
            File.WriteAllText(sTarget, "old");

            // Without -overwrite the existing target stays as it was, and the output goes to the
            // next free numbered name, page(1).pdf.
            oRun.Run("-verb", "convert", "-src", oRun.m_sPage, "-outfile", sTarget);
            Assert.Equal(0, oRun.m_nExitCode);
            Assert.Equal("old", File.ReadAllText(sTarget));
            Assert.Contains("Meeting notes", File.ReadAllText(oRun.PathOf("page(1).pdf")));

            oRun.Run("-verb", "convert", "-src", oRun.m_sPage, "-outfile", sTarget, "-overwrite", "true");
            Assert.Equal(0, oRun.m_nExitCode);
            Assert.Contains("Meeting notes", File.ReadAllText(sTarget));
            // With -overwrite true the target itself is replaced, so no further numbered copy
            // appears.
            Assert.False(File.Exists(oRun.PathOf("page(2).pdf")));
        }

        [Fact]
        public void ConvertFailsForAMissingSource()
        {
            OneNoteRun oRun = new OneNoteRun();
            oRun.Run("-verb", "convert", "-src", oRun.PathOf("none.one"), "-outfile", oRun.PathOf("none.pdf"));
            Assert.Equal(1, oRun.m_nExitCode);
            Assert.Contains("Error in function 'onApplication.OpenHierarchy(...)'", oRun.m_sLog);
            Assert.DoesNotContain("<!--data-->", oRun.m_sLog);
            Assert.False(File.Exists(oRun.PathOf("none.pdf")));
        }

        [Fact]
        public void PrintHandsAPublishedDocToTheWordHelper()
        {
            OneNoteRun oRun = new OneNoteRun();
            oRun.Run("-verb", "print", "-src", oRun.m_sPage, "-outfmt", "xps", "-prn", "Office Printer", "-copies", "2");
            Assert.Equal(1, oRun.m_nExitCode);
            // Even with -outfmt xps, print publishes page.doc into a OneNoteHelper_<digits> folder
            // and passes that file to the WordHelper.
            Assert.Matches(@"Attempt to Publish \('[^']*OneNoteHelper_\d+[/\\]page\.doc'\)", oRun.m_sLog);
            Assert.Matches(@"WordHelper: ProcessWordFile\(\): Attempt to process document file '[^']*OneNoteHelper_\d+[/\\]page\.doc'", oRun.m_sLog);
            // These steps must appear in this order on nearby lines. Under Mono the Word document
            // is not a COM object, which gives exit code 1, yet the printer is still restored and
            // Word still quits.
            Assert.Matches(@"OpenNoRepairDialog\(\) succeed!.*\s.*\s.*WordDoc is not a COM object!.*\s.*ActivePrinter is restored.*\s.*WordQuit\(\) function succeed", oRun.m_sLog);
        }
    }
}
