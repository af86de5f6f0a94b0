Imports System.IO
Imports Xunit

''' <summary>
''' The helpers started as processes, as the parent program starts them.
''' </summary>
Public Class StartTests

    <Fact>
    Sub WordHelperRejectsAnUnknownVerb()
        Dim sLog As String = Path.Combine(HelperRun.NewFolder(), "log.htm")
        ' The log path goes both to HelperRun and to the helper's own -log switch.
        Dim oRun As New HelperRun("WordHelper.exe", sLog, "-verb", "shred", "-log", sLog)
        ' An unknown verb makes the helper exit with 1 when it reads its command line, before it
        ' processes any file.
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("WordHelperLoadCMD() failed.", oRun.Log)
        Assert.DoesNotContain("ProcessWordFile", oRun.Log)
    End Sub

    <Fact>
    Sub XLSHelperRejectsTooFewArguments()
        Dim sLog As String = Path.Combine(HelperRun.NewFolder(), "log.htm")
        Dim oRun As New HelperRun("XLSHelper.exe", sLog, "print", "book.xls", "Printer", "1", sLog)
        Assert.Equal(1, oRun.ExitCode)
        ' The rejection happens before any logging, so no log file is created at all.
        Assert.False(File.Exists(sLog))
    End Sub

    ''' <summary>
    ''' Under Mono each job runs on the stand-in up to the IsComObject check after the open, fails
    ''' there, then still puts back what it changed and quits the instance it made.
    ''' </summary>
    <Theory>
    <InlineData("print")>
    <InlineData("convert")>
    <InlineData("getinfo")>
    Sub WordJobStopsAfterTheOpen(ByVal sVerb As String)
        Dim sFolder As String = NewDocument("a.doc")
        ' Every switch any of the three verbs might need is passed, so one command line serves
        ' print, convert and getinfo alike.
        Dim oRun As New HelperRun("WordHelper.exe", sFolder & "log.htm", "-verb", sVerb, "-src", sFolder & "a.doc", "-spwd", "secret",
                                  "-prn", "Printer", "-outfmt", "pdf", "-outfile", sFolder & "a.pdf", "-log", sFolder & "log.htm")
        ' The job fails at the COM check right after the open, yet still restores the active
        ' printer and quits Word.
        oRun.AssertSteps("'Word.Application' instance is created.", "MS Word 2016 found.", "OpenNoRepairDialog() succeed!",
                    "'WordDoc is not a COM object!'", "WordApp.ActivePrinter is restored to", "WordQuit() function succeed.")
        Assert.DoesNotContain("FAIL in", oRun.Log)
        Assert.Contains("-spwd = '***'", oRun.Log)
        Assert.DoesNotContain("secret", oRun.Log)
    End Sub

    <Theory>
    <InlineData("print {0}a.xls Printer 2 1 all 1-3 100 {0}log.htm")>
    <InlineData("convert {0}a.xls pdf all {0}a.pdf 1 {0}log.htm")>
    Sub XLSJobStopsAfterTheOpen(ByVal sArgs As String)
        Dim sFolder As String = NewDocument("a.xls")
        ' The folder, which ends in a separator, is put in front of each file name before the
        ' string is split on spaces, so a folder path containing a space would break the arguments
        ' apart.
        Dim oRun As New HelperRun("XLSHelper.exe", sFolder & "log.htm", String.Format(sArgs, sFolder).Split(" "c))
        oRun.AssertSteps("'Excel.Application' instance is created.", "ExcelApp.ActivePrinter = ", "Attempt to open file",
                    "ExcelQuit() function succeed.")
        ' These three checks show the run stopped after the open attempt and never reported a
        ' loaded document.
        Assert.DoesNotContain("ProcessExcelFile(): fail in", oRun.Log)
        Assert.DoesNotContain("file loading failed", oRun.Log)
        Assert.DoesNotContain("Document is loaded", oRun.Log)
    End Sub

    <Theory>
    <InlineData("print")>
    <InlineData("convert")>
    <InlineData("getinfo")>
    Sub AcrobatJobStopsAfterTheOpen(ByVal sVerb As String)
        Dim sFolder As String = NewDocument("a.pdf")
        Dim oRun As New HelperRun("AcrobatHelper.exe", sFolder & "log.htm", "-verb", sVerb, "-src", sFolder & "a.pdf", "-prn", "Printer",
                                  "-outfmt", "docx", "-outfile", sFolder & "a.docx", "-log", sFolder & "log.htm")
        oRun.AssertSteps("'AcroExch.App' instance is created.", "Attempt to CreateObject('AcroExch.AVDoc')", "Attempt to open file",
                    "failed attempt in access to Acrobat document COM object!", "AcrobatQuit() function succeed.")
        Assert.DoesNotContain("fail in changing", oRun.Log)
        Assert.DoesNotContain("file loading failed", oRun.Log)
    End Sub

    <Fact>
    Sub MissingDocumentFailsAtTheOpen()
        ' No document is written here, so the open must fail.
        Dim sFolder As String = HelperRun.NewFolder() & Path.DirectorySeparatorChar
        Dim oRun As New HelperRun("WordHelper.exe", sFolder & "log.htm", "-verb", "getinfo", "-src", sFolder & "a.doc", "-log", sFolder & "log.htm")
        ' Word first tries OpenNoRepairDialog(), falls back to Open(), and only then reports the
        ' loading failure, still cleaning up afterwards.
        oRun.AssertSteps("OpenNoRepairDialog() failed!", "Try use Open() method.", "file loading failed!",
                    "WordApp.ActivePrinter is restored to", "WordQuit() function succeed.")
        ' A second log name keeps this run's output apart from the Word run above.
        oRun = New HelperRun("XLSHelper.exe", sFolder & "log2.htm", "convert", sFolder & "a.xls", "pdf", "all", sFolder & "a.pdf", "1", sFolder & "log2.htm")
        oRun.AssertSteps("Attempt to open file", "file loading failed!", "ExcelQuit() function succeed.")
    End Sub

    ''' <summary>
    ''' A fresh folder, with a trailing separator, holding the one document.
    ''' </summary>
    Private Shared Function NewDocument(ByVal sName As String) As String
        Dim sFolder As String = HelperRun.NewFolder() & Path.DirectorySeparatorChar
        ' Only a small text file is written, so none of the tests can get past the open step.
        File.WriteAllText(sFolder & sName, "document")
        Return sFolder
    End Function

End Class
