Imports System.Net.Sockets
Imports System.Threading
Imports Cashlogy_PI
Imports NORVORA
Imports Xunit

''' <summary>
''' The plug-in as a host uses it, against a scripted peer. One class, so that no two tests run at once
''' and the keys held in one test cancel no other.
''' </summary>
Public Class CashlogyProtocolTests

    ''' <summary>
    ''' The sale command as the plug-in sends it for a TenderedAmount of 12.34: the amount goes on
    ''' the wire in cents, as 1234 in the fifth #-separated field.
    ''' </summary>
    Private Const SaleCommand As String = "#C#1#TillCode#1234#0#0#0#0#0#1#1##"

    ''' <summary>
    ''' Each test gets a plug-in wired to its own peer's port, with 12.34 tendered unless the test
    ''' sets another amount.
    ''' </summary>
    Private Shared Function Plugin(peer As ScriptedPeer) As CashlogyProtocol
        Return New CashlogyProtocol("127.0.0.1", peer.Port) With {.TenderedAmount = 12.34D}
    End Function

    <Fact>
    Public Sub Sale_TakesTheAmountThroughTheMachine()
        ' The first reply answers the status query "#?#". The second answers the sale in cents:
        ' 2000 inserted and 766 returned give 20.00 and 7.66, so the amount received is 20.00 -
        ' 7.66 = 12.34.
        Using peer As New ScriptedPeer("#0#", "#0#2000#766#0#0#")
            Dim sale As CashlogyProtocol = Plugin(peer)
            Assert.True(sale.GetAuthorisation(False))
            Assert.Equal({"#?#", SaleCommand}, peer.Commands)
            Assert.Equal(20D, sale.AmountInserted)
            Assert.Equal(7.66D, sale.AmountReturned)
            Assert.Equal(12.34D, sale.AmountReceived)
        End Using
    End Sub

    <Fact>
    Public Sub Refund_PaysTheAmountOutNegated()
        ' A refund pays 500 cents out with "#P#". The returned amount comes back negated, -5,
        ' while the amount received stays positive.
        Using peer As New ScriptedPeer("#0#", "#0#500#0#")
            Dim refund As CashlogyProtocol = Plugin(peer)
            refund.TenderedAmount = 5D
            Assert.True(refund.GetAuthorisation(True))
            Assert.Equal({"#?#", "#P#500#1#1#0"}, peer.Commands)
            Assert.Equal(-5D, refund.AmountReturned)
            Assert.Equal(5D, refund.AmountReceived)
        End Using
    End Sub

    <Fact>
    Public Sub Backoffice_OpensTheMachinesBackoffice()
        Using peer As New ScriptedPeer("#0#", "#0#")
            Plugin(peer).Backoffice()
            Assert.Equal({"#?#", "#G#1#1#1#1#1#1#1#1#1#1#1#1#1#"}, peer.Commands)
        End Using
    End Sub

    ''' <summary>
    ''' Starts a sale whose reply the peer holds back, cancels once the peer has the sale, and checks
    ''' that the plug-in gives up and sends the machine a cancel.
    ''' </summary>
    Private Shared Sub AssertCancelledDuringTheWait(cancel As Action(Of CashlogyProtocol))
        ' The Nothing holds back the sale reply, so the plug-in is left waiting. The third reply
        ' answers the cancel "#!#".
        Using peer As New ScriptedPeer("#0#", Nothing, "#0#")
            Dim sale As CashlogyProtocol = Plugin(peer)
            Dim authorisation As Task(Of Boolean) = Task.Run(Function() sale.GetAuthorisation(False))
            ' Cancelling only after the peer has recorded the sale makes the cancel land inside
            ' the wait and not before the sale is sent.
            Assert.True(SpinWait.SpinUntil(Function() peer.Commands.Length = 2, 5000))
            cancel(sale)
            ' The timeout turns a plug-in that never gives up into a failed test rather than a
            ' hung run.
            Assert.True(authorisation.Wait(5000))
            Assert.False(authorisation.Result)
            Assert.Equal("User cancelled the transaction manually!", sale.UserWarnings)
            Assert.Equal({"#?#", SaleCommand, "#!#"}, peer.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub AbortTransaction_ByTheHostWhileWaiting_Cancels()
        AssertCancelledDuringTheWait(Sub(sale) sale.AbortTransaction())
    End Sub

    <Fact>
    Public Sub LeftCtrlAndShiftHeldWhileWaiting_Cancels()
        ' Needs the X display that DISPLAY names, and xdotool, as .ci/run sets up.
        Try
            ' Holding left Ctrl and Shift on the display has to end the wait just as
            ' AbortTransaction does.
            AssertCancelledDuringTheWait(Sub(sale) Xdotool("keydown Control_L Shift_L"))
        Finally
            ' The keys are released even when an assertion fails, so a key left held cannot cancel
            ' a later test.
            Xdotool("keyup Control_L Shift_L")
        End Try
    End Sub

    Private Shared Sub Xdotool(arguments As String)
        Using process As Process = Diagnostics.Process.Start("xdotool", arguments)
            process.WaitForExit()
            ' A nonzero exit means the keys were not pressed, so the test fails here instead of
            ' timing out later.
            Assert.Equal(0, process.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub MachineNotInitialised_IsInitialisedFirst()
        ' "#ER:ILLEGAL#" to the status query marks a machine that is not initialised. The plug-in
        ' sends "#I#" and goes on with the sale once it gets "#0#1.0#".
        Using peer As New ScriptedPeer("#ER:ILLEGAL#", "#0#1.0#", "#0#2000#766#0#0#")
            Assert.True(Plugin(peer).GetAuthorisation(False))
            Assert.Equal({"#?#", "#I#", SaleCommand}, peer.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub MachineBusy_IsCancelledThenReset_AndTheCallFails()
        ' Replies map one-to-one onto commands. "#I#" and the first "#!#" get busy, then the reset
        ' "#Z#" and the second "#!#" get "#0#".
        Using peer As New ScriptedPeer("#ER:ILLEGAL#", "#ER:Busy#", "#ER:Busy#", "#0#", "#0#")
            Dim sale As CashlogyProtocol = Plugin(peer)
            Assert.False(sale.GetAuthorisation(False))
            Assert.Equal("Machine is in Error Sate / Busy. Resetted Machine! Please try again!", sale.UserWarnings)
            Assert.Equal({"#?#", "#I#", "#!#", "#Z#", "#!#"}, peer.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub WarningStatus_IsKeptAsAWarning()
        ' A sale reply led by "WR:" still authorises. Its status text is kept as the warning, and
        ' the amounts are still read from it.
        Using peer As New ScriptedPeer("#0#", "#WR:LEVEL#2000#766#0#0#")
            Dim sale As CashlogyProtocol = Plugin(peer)
            Assert.True(sale.GetAuthorisation(False))
            Assert.Equal("WR:LEVEL", sale.UserWarnings)
            Assert.Equal(12.34D, sale.AmountReceived)
        End Using
    End Sub

    ''' <summary>
    ''' A failed reply, then the cancel, which the machine answers, or drops the connection on, stays
    ''' silent on, or stops halfway through answering: the call still ends.
    ''' </summary>
    <Theory>
    <InlineData("Error: Invalid Reply: #0#", "#0#", "#0#", "#0#")>
    <InlineData("Error in Cashlogy connection.", "#0#", "#ER:GENERIC#0#0#0#0#", "#0#")>
    <InlineData("Error: G05", "#0#", "#G05#0#0#0#0#", "#0#")>
    <InlineData("Error: Invalid Reply: #0#", "#0#", "#0#")>
    <InlineData("Error: Invalid Reply: #0#", "#0#", "#0#", Nothing)>
    <InlineData("Error: Invalid Reply: #0#", "#0#", "#0#", "#0", Nothing)>
    Public Sub FailedReply_FailsAndCancels(message As String, ParamArray replies As String())
        ' The rows differ only in the sale reply and in what happens to the cancel: answered,
        ' dropped at the script's end, held back, or cut short after "#0".
        Using peer As New ScriptedPeer(replies)
            Dim sale As CashlogyProtocol = Plugin(peer)
            Dim authorisation As Task(Of Boolean) = Task.Run(Function() sale.GetAuthorisation(False))
            ' The longer bound leaves the plug-in time to give up on a silent peer.
            Assert.True(authorisation.Wait(15000))
            Assert.False(authorisation.Result)
            Assert.Equal(message, sale.UserWarnings)
            Assert.Equal({"#?#", SaleCommand, "#!#"}, peer.Commands)
        End Using
    End Sub

    <Fact>
    Public Sub MachineNotReachable_IsReportedToTheHost()
        Dim peer As New ScriptedPeer()
        ' The peer is stopped before use, so the connection is refused.
        peer.Dispose()
        Dim log As New RecordingLog
        Dim sale As CashlogyProtocol = Plugin(peer)
        sale.oLogToEventViewer = log
        Dim progress As New List(Of String)
        AddHandler sale.Progress, Sub(statusType, message) progress.Add($"{statusType}: {message}")
        Assert.False(sale.GetAuthorisation(False))
        ' Single also proves that exactly one error reached the host's log, as a SocketException.
        Assert.IsType(Of SocketException)(log.Errors.Single())
        Assert.Equal(log.Errors.Single().Message, sale.UserWarnings)
        ' The same message must reach the host once as a Progress event, prefixed "Error: ".
        Assert.Equal({$"Error: {sale.UserWarnings}"}, progress)
    End Sub

    Private Class RecordingLog
        Implements IBSPI.ILogToEventViewer

        ''' <summary>
        ''' Holds each logged exception in order. Info messages are dropped.
        ''' </summary>
        Public ReadOnly Errors As New List(Of Exception)

        Public Sub LogErrorToEventViewer(oException As Exception) Implements IBSPI.ILogToEventViewer.LogErrorToEventViewer
            Errors.Add(oException)
        End Sub

        Public Sub LogInfoToEventViewer(strMessage As String) Implements IBSPI.ILogToEventViewer.LogInfoToEventViewer
        End Sub
    End Class

End Class
