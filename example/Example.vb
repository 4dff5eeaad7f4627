' Does the point-of-sale host's part, which can't be had here: one sale, refund or backoffice call
' of the plug-in, with its settings kept in SETTINGS_FILE.
' Usage: Example SETTINGS_FILE sale AMOUNT | refund AMOUNT | backoffice
Imports System.Globalization
Imports System.IO
Imports Cashlogy_PI
Imports NORVORA
Imports NORVORA.J2Errors

Module Example

    Function Main(args As String()) As Integer
        Dim settingsFile As String = args(0)
        If Not File.Exists(settingsFile) Then
            ' First use: the host saves the default settings, for the user to edit.
            File.WriteAllText(settingsFile, New clsCashlogyPluginSettings().SerializeToXML())
        End If

        Dim plugin As New CashlogyProtocol With {
            .Settings = clsCashlogyPluginSettings.DeserializeFromXML(File.ReadAllText(settingsFile)),
            .oLogToEventViewer = New ErrorStreamLog()}
        AddHandler plugin.Progress, Sub(statusType, message) Console.WriteLine($"Progress {statusType}: {message}")
        Trace.Listeners.Add(New ConsoleTraceListener())
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               plugin.AbortTransaction()
                                           End Sub

        If args(1) = "backoffice" Then
            plugin.Backoffice()
            Return 0
        End If

        plugin.TenderedAmount = Decimal.Parse(args(2), CultureInfo.InvariantCulture)
        Dim authorised As Boolean = plugin.GetAuthorisation(args(1) = "refund")
        Console.WriteLine($"Authorised: {authorised}")
        Console.WriteLine($"AmountInserted: {plugin.AmountInserted:F2}")
        Console.WriteLine($"AmountReturned: {plugin.AmountReturned:F2}")
        Console.WriteLine($"AmountReceived: {plugin.AmountReceived:F2}")
        Console.WriteLine($"UserWarnings: {plugin.UserWarnings}")
        Return If(authorised, 0, 1)
    End Function

    ''' <summary>
    ''' The host's event log: here, the error stream.
    ''' </summary>
    Private Class ErrorStreamLog
        Implements IBSPI.ILogToEventViewer

        Public Sub LogErrorToEventViewer(oException As Exception) Implements IBSPI.ILogToEventViewer.LogErrorToEventViewer
            Console.Error.WriteLine($"Event log, error: {oException.GetFullErrorMessage()}")
        End Sub

        Public Sub LogInfoToEventViewer(strMessage As String) Implements IBSPI.ILogToEventViewer.LogInfoToEventViewer
            Console.Error.WriteLine($"Event log, info: {strMessage}")
        End Sub
    End Class

End Module
