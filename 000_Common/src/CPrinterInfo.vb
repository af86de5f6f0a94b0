Imports System.Collections.Specialized
Imports System.Drawing.Printing
Imports Microsoft.Win32

''' <summary>
''' Printers as the system lists them. The default printer and the drivers are read from where
''' Windows keeps them in the registry.
''' </summary>
Public Class CPrinterInfo

    Const sWINDOWS_KEY As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\Windows"
    Const sPRINTERS_KEY As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Print\Printers\"

    Public Function GetInstalledPrinters() As StringCollection
        Dim saPrinters As New StringCollection
        For Each sPrinter As String In PrinterSettings.InstalledPrinters
            saPrinters.Add(sPrinter)
        Next
        Return saPrinters
    End Function

    ''' <summary>
    ''' The Device value is "name,winspool,port".
    ''' </summary>
    Public Function GetDefaultPrinterName() As String
        Dim sDevice As String = Registry.GetValue(sWINDOWS_KEY, "Device", Nothing)
        If IsNothing(sDevice) Then
            Return New PrinterSettings().PrinterName
        End If
        Return sDevice.Split(","c)(0)
    End Function

    ''' <summary>
    ''' Never throws, so that the caller can always put the old printer back.
    ''' </summary>
    Public Function SetDefaultPrinter(ByVal sPrinterName As String) As Boolean
        Try
            Registry.SetValue(sWINDOWS_KEY, "Device", sPrinterName & ",winspool,Ne00:")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetPrinterDriverName(ByVal sPrinterName As String) As String
        Return Registry.GetValue(sPRINTERS_KEY & sPrinterName, "Printer Driver", "")
    End Function

    ''' <summary>
    ''' Paper sizes are given in hundredths of an inch.
    ''' </summary>
    Public Function GetSelectedPaperWidth(ByVal sPrinterName As String) As Double
        Dim oSettings As New PrinterSettings With {.PrinterName = sPrinterName}
        Return oSettings.DefaultPageSettings.PaperSize.Width / 100
    End Function

    Public Function GetSelectedPaperHeight(ByVal sPrinterName As String) As Double
        Dim oSettings As New PrinterSettings With {.PrinterName = sPrinterName}
        Return oSettings.DefaultPageSettings.PaperSize.Height / 100
    End Function

    Public Function InchesToTwips(ByVal dInches As Double) As Integer
        Return CInt(dInches * 1440)
    End Function

End Class
