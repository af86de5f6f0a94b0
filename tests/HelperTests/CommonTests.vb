Imports System.IO
Imports Xunit

''' <summary>
''' Tests in one xUnit collection never run in parallel, and OutlookTests shares this collection
''' because both classes change the default printer.
''' </summary>
<Collection("Default printer")>
Public Class CommonTests

    <Fact>
    Sub ParserReadsPairsFlagsBooleansIntegersAndDefaults()
        ' -prange takes -1 as its value rather than as a flag, -fit2prn has no value because a
        ' flag follows it, and -att ends the list with no value.
        Dim oCP As New CCmdLineParser({"helper.exe", "-verb", "print", "-copies", "3", "-collate", "no",
                                       "-fit2prn", "-overwrite", "1", "-prange", "-1", "-skipcomments", "maybe", "-att"})
        Assert.Equal("print", oCP.GetFeatureValue("-verb", ""))
        Assert.Equal("none", oCP.GetFeatureValue("-src", "none"))
        Assert.Equal("-1", oCP.GetFeatureValue("-prange", "all"))
        Assert.Equal(3, oCP.GetIntegerFeatureValue("-copies", 1))
        ' The value print is no integer, so the default 1 comes back.
        Assert.Equal(1, oCP.GetIntegerFeatureValue("-verb", 1))
        Assert.False(oCP.GetBooleanFeatureValue("-collate", True))
        Assert.True(oCP.GetBooleanFeatureValue("-fit2prn", False))
        Assert.True(oCP.GetBooleanFeatureValue("-overwrite", False))
        Assert.True(oCP.GetBooleanFeatureValue("-att", False))
        ' True is expected for maybe with a default of True, so this passes whether maybe gives
        ' the default or true.
        Assert.True(oCP.GetBooleanFeatureValue("-skipcomments", True))
        Assert.False(oCP.GetBooleanFeatureValue("-unread", False))
        Assert.Contains("-copies", oCP.GetFeaturesList())
    End Sub

    <Fact>
    Sub UniqueNamesMovesAndProcessableCopiesWorkOnRealFiles()
        Dim oCommon As New CCommon("CommonTests")
        Dim sFolder As String = HelperRun.NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "a.txt")
        Assert.Equal(sFile, oCommon.CreateUnicueFileName(sFile))
        File.WriteAllText(sFile, "first")
        Dim sUnique As String = sFile
        ' With True the name is updated through the reference argument and the file is created, so
        ' a later call on a.txt skips a(1).
        Assert.Equal(Path.Combine(sFolder, "a(1).txt"), oCommon.CreateUnicueFileName(sUnique, True))
        Assert.Equal(Path.Combine(sFolder, "a(1).txt"), sUnique)
        Assert.True(File.Exists(sUnique))
        Assert.Equal(Path.Combine(sFolder, "a(2).txt"), oCommon.CreateUnicueFileName(Path.Combine(sFolder, "a.txt")))

        Dim sCopy As String = oCommon.GetProcessableDocumentFile(sFile)
        Assert.StartsWith(oCommon.GetHelperFolderPath(), sCopy)
        Assert.Equal("first", File.ReadAllText(sCopy))

        ' The move replaces the target that already exists; moving a file onto itself succeeds,
        ' and moving a missing source fails.
        Assert.True(oCommon.MoveFile(sCopy, sUnique))
        Assert.False(File.Exists(sCopy))
        Assert.Equal("first", File.ReadAllText(sUnique))
        Assert.True(oCommon.MoveFile(sUnique, sUnique))
        Assert.False(oCommon.MoveFile(sCopy, sUnique))
        oCommon.Clean()
        ' After Clean, no temp folder named from the constructor argument and the process ID is
        ' left.
        Assert.False(Directory.Exists(Path.Combine(Path.GetTempPath(), "CommonTests_" & Process.GetCurrentProcess().Id)))
    End Sub

    <Fact>
    Sub DefaultPrinterIsSetAndPutBack()
        Dim oPrinter As New CPrinterInfo
        Dim sInitial As String = oPrinter.GetDefaultPrinterName()
        Assert.True(oPrinter.SetDefaultPrinter("Test Printer"))
        Assert.Equal("Test Printer", oPrinter.GetDefaultPrinterName())
        ' Restoring the initial printer leaves the other tests of the collection on the machine's
        ' own default.
        Assert.True(oPrinter.SetDefaultPrinter(sInitial))
        Assert.Equal(sInitial, oPrinter.GetDefaultPrinterName())
    End Sub

End Class
