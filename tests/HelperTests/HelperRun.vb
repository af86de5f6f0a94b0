Imports System.IO
Imports Xunit

''' <summary>
''' Starts a helper under Mono as the parent program does and hands back its exit code and log.
''' </summary>
Public Class HelperRun

    Public ExitCode As Integer
    Public Log As String = ""

    ''' <summary>
    ''' A fresh folder under the temp folder for one test's files.
    ''' </summary>
    Public Shared Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "helpertests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Sub New(ByVal sExe As String, ByVal sLog As String, ByVal ParamArray saArgs() As String)
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sExe) & """")
        For Each sArg As String In saArgs
            oInfo.Arguments &= " """ & sArg & """"
        Next
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Using oProcess As Process = Process.Start(oInfo)
            oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            ExitCode = oProcess.ExitCode
        End Using
        If File.Exists(sLog) Then
            Log = File.ReadAllText(sLog)
        End If
    End Sub

    ''' <summary>
    ''' Exit code 1, and the steps in this order in the log, then the COM server released.
    ''' </summary>
    Public Sub AssertSteps(ByVal ParamArray saSteps() As String)
        Assert.Equal(1, ExitCode)
        Dim nPos As Integer = 0
        For Each sStep As String In saSteps.Concat({"COM server object is released.", "CloseHelperApp( 'FAIL!' )"})
            nPos = Log.IndexOf(sStep, nPos, StringComparison.Ordinal)
            Assert.True(nPos >= 0, "'" & sStep & "' is missing or out of order in: " & Log)
        Next
    End Sub

End Class
