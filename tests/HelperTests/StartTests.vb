Imports System.IO
Imports Xunit

''' <summary>
''' The helpers started as processes, as the parent program starts them.
''' </summary>
Public Class StartTests

    <Fact>
    Sub WordHelperRejectsAnUnknownVerb()
        Dim sLog As String = Path.Combine(HelperRun.NewFolder(), "log.htm")
        Dim oRun As New HelperRun("WordHelper.exe", sLog, "-verb", "shred", "-log", sLog)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("WordHelperLoadCMD() failed.", oRun.Log)
        Assert.DoesNotContain("ProcessWordFile", oRun.Log)
    End Sub

    <Fact>
    Sub XLSHelperRejectsTooFewArguments()
        Dim sLog As String = Path.Combine(HelperRun.NewFolder(), "log.htm")
        Dim oRun As New HelperRun("XLSHelper.exe", sLog, "print", "book.xls", "Printer", "1", sLog)
        Assert.Equal(1, oRun.ExitCode)
        Assert.False(File.Exists(sLog))
    End Sub

    <Fact>
    Sub WordHelperParsesItsOptions()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sLog As String = Path.Combine(sFolder, "log.htm")
        File.WriteAllText(Path.Combine(sFolder, "a.doc"), "text")
        Dim oRun As New HelperRun("WordHelper.exe", sLog, "-verb", "getinfo", "-src", Path.Combine(sFolder, "a.doc"),
                                  "-spwd", "secret", "-prange", "1-3", "-log", sLog)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("-prange = '1-3'", oRun.Log)
        Assert.Contains("-spwd = '***'", oRun.Log)
        Assert.DoesNotContain("secret", oRun.Log)
        Assert.Contains("'Word.Application' instance creation failed!", oRun.Log)
    End Sub

    <Fact>
    Sub AcrobatHelperParsesItsOptions()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sLog As String = Path.Combine(sFolder, "log.htm")
        File.WriteAllText(Path.Combine(sFolder, "a.pdf"), "%PDF")
        Dim oRun As New HelperRun("AcrobatHelper.exe", sLog, "-verb", "getinfo", "-src", Path.Combine(sFolder, "a.pdf"),
                                  "-copies", "2", "-log", sLog)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("-copies = '2'", oRun.Log)
        Assert.Contains("'AcroExch.App' instance creation failed!", oRun.Log)
    End Sub

    <Fact>
    Sub XLSHelperParsesItsArguments()
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sLog As String = Path.Combine(sFolder, "log.htm")
        File.WriteAllText(Path.Combine(sFolder, "a.xls"), "book")
        Dim oRun As New HelperRun("XLSHelper.exe", sLog, "convert", Path.Combine(sFolder, "a.xls"), "pdf", "all",
                                  Path.Combine(sFolder, "a.pdf"), "1", sLog)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("XLSHelperLoadCMD() succeed.", oRun.Log)
        Assert.Contains("'Excel.Application' instance creation failed!", oRun.Log)
    End Sub

End Class
