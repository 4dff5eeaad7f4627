' Drives a cash machine over TCP with a '#'-delimited text protocol, and holds the settings it
' connects with. GetAuthorisation and Backoffice each reset the abort flag and amounts, open a
' fresh connection in InitializeMachine, exchange commands through SendCommandAndGetReply, and
' close the socket in a Finally block. On failure they first send the cancel command "#!#" over
' the still-open stream. The socket and stream are shared fields set by InitializeMachine, so
' sending works only between that call and CloseConnection. AbortTransaction raises a flag that
' the wait loops read, and clsCashlogyPluginSettings supplies host and port and round-trips
' through XML.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports NORVORA
Imports NORVORA.J2Errors

''' <summary>
''' One socket field and one stream field serve every command, so two operations running at once on
''' the same instance would share them.
''' </summary>
Public Class CashlogyProtocol

    ''' <summary>
    ''' Optional. GetAuthorisation and Backoffice call it with ?. so Nothing skips event logging,
    ''' but the private Log methods call it directly.
    ''' </summary>
    Public Property oLogToEventViewer As IBSPI.ILogToEventViewer = Nothing

    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)

    Public Event Progress As delProgress

    ''' <summary>
    ''' InitializeMachine reads CashlogyIP and CashlogyPort from here, so after the parameterless
    ''' constructor this must be set before any operation.
    ''' </summary>
    Public Property Settings As clsCashlogyPluginSettings = Nothing

    ''' <summary>
    ''' Sent to the machine in hundredths, rounded with F0, so 12.50 goes out as "1250".
    ''' </summary>
    Public Property TenderedAmount As Decimal = 0D
    Public Property CashbackAmount As Decimal = 0D
    ''' <summary>
    ''' Holds a WR/ER status from the last reply or the message of the last exception.
    ''' InitializeMachine clears it only after the socket connects.
    ''' </summary>
    Public Property UserWarnings As String = ""
    Public Property AmountInserted As Decimal = 0D
    Public Property AmountReturned As Decimal = 0D
    ''' <summary>
    ''' For a sale reply "#0#2000#750#0#0#", AmountInserted is 20.00 and AmountReturned is 7.50,
    ''' giving 12.50.
    ''' </summary>
    Public ReadOnly Property AmountReceived As Decimal
        Get
            Return AmountInserted - AmountReturned
        End Get
    End Property

    Public Property AmountCharged As Decimal = 0D

    Private Const K_BufferSize As Integer = 1024
    ' Seconds to wait for the reply to a cancel, which no cancel request can end.
    Private Const K_CancelReplyTimeout As Integer = 10

    ''' <summary>
    ''' Set by AbortTransaction, cleared at the start of each operation, and polled in both wait
    ''' loops of SendCommandAndGetReply.
    ''' </summary>
    Private _AbortingTransaction As Boolean = False

    Private oClient As System.Net.Sockets.TcpClient
    Private oStream As System.Net.Sockets.NetworkStream
    Private _LogRowNumber As Object

    ''' <summary>
    ''' Leaves Settings as Nothing.
    ''' </summary>
    Public Sub New()
        oClient = Nothing
        oStream = Nothing

        _LogRowNumber = 0
    End Sub
    Public Sub New(IP As String, Port As Integer)
        oClient = Nothing
        oStream = Nothing
        _LogRowNumber = 0

        Settings = New clsCashlogyPluginSettings With {.CashlogyIP = IP, .CashlogyPort = Port}
    End Sub

    ''' <summary>
    ''' Takes effect at the next poll inside SendCommandAndGetReply, whose exception
    ''' GetAuthorisation catches before it cancels.
    ''' </summary>
    Public Sub AbortTransaction()
        _AbortingTransaction = True
    End Sub
    ''' <summary>
    ''' True sends the refund command "P", False sends the sale command "C". Returns True only if
    ''' nothing threw; the amounts and UserWarnings carry the outcome.
    ''' </summary>
    Public Function GetAuthorisation(ByVal lReturns As Boolean) As Boolean
        Trace.WriteLine("Starting Authorisation ...", "Cashlogy")
        Trace.WriteLine("Initialising variables ...", "Cashlogy")
        Dim lError As Boolean = False
        _AbortingTransaction = False
        Trace.WriteLine("Clearing values...", "Cashlogy")
        AmountInserted = 0D
        AmountReturned = 0D
        Try
            Dim strRequest As String = ""
            Dim strReply As String = ""

            ' Must come first, because it creates the stream every later send writes to.
            InitializeMachine()

            Trace.WriteLine($"{If(lReturns, "Refund", "Sale")} for {TenderedAmount:F2}", "Cashlogy")

            strRequest = ""
            strReply = ""

            'COMMAND:	C
            '	Begin a transaction.

            'ARGUMENTS:
            '	delimiter	<Whitespace>	
            '	≥0Transaction authorized.
            '	G <R.Code>0Generic error. R.Code is a 2 digit code.
            '	Z<F.Code>0DSP Error (critical error) or DSP Warning. F.Code is a 3 digit code.
            '	WR<W.Code><Whitespace>0Warning. W.Code is a 3 digit code.

            'reply status '#<Status>#<AmntCharged>#<AmntReturned>#<AmntIntroManually ) *>#<AddedInChange>#

            Dim regMain As Match

            If lReturns Then
                ' With TenderedAmount 20 this builds "#P#2000#1#1#0".
                strRequest = $"#P#{TenderedAmount * 100:F0}#1#1#0" '# P # <that is is the machine tries to pay as much as it can with the available notes>  # 1 ( 0 = just assume that is has received, have the cash deposited in the  #0=give the customer the opportunity to press the cashbutton on the front of the machine tovcancell the winthdrawl.)
                strReply = SendCommandAndGetReply(strRequest)
                ' The refund reply has three fields between four '#' marks, against five fields
                ' for a sale.
                regMain = Regex.Match(strReply, "^#(?<Status>.*)#(?<AmntDispensed>.*)#(?<AmntAdded>.*)#$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Else
                ' The interpolations {1} and {""} yield "1" and nothing, so 12.50 builds
                ' "#C#1#TillCode#1250#0#0#0#0#0#1#1##".
                strRequest = $"#C#{1}#{"TillCode"}#{TenderedAmount * 100:F0}#0#0#0#0#0#{1}#1#{""}#"
                strReply = SendCommandAndGetReply(strRequest)
                regMain = Regex.Match(strReply, "^#(?<Status>.*)#(?<AmntCharged>.*)#(?<AmntReturned>.*)#(?<AmntIntroManually>.*)#(?<AddedInChange>.*)#$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            End If

            If Not regMain.Success Then
                Trace.WriteLine("Invalid Reply!", "Cashlogy")
                Throw New myAppException($"Error: Invalid Reply: {strReply}")
            End If

            ' This reply matches both patterns and its status starts with ER, so without this test
            ' it would pass at the status check below as a mere warning.
            If strReply.Equals("#ER:GENERIC#0#0#0#0#", StringComparison.InvariantCultureIgnoreCase) Then
                AmountInserted = 0D
                AmountReturned = 0D
                Trace.WriteLine("Error in connection.", "Cashlogy")
                'cashlogy not connected.
                Throw New myAppException("Error in Cashlogy connection.")
            End If


            Dim strStatus As String = regMain.Groups("Status").Value
            ' Accepts status "0" or one StartsWithAny finds beginning with WR or ER. Any other
            ' status throws and ends in the cancel path.
            If strStatus.Equals("0", StringComparison.InvariantCultureIgnoreCase) OrElse strStatus.StartsWithAny(StringComparison.InvariantCultureIgnoreCase, {"WR", "ER"}) Then
                If lReturns Then
                    ' Both values are negated. For reply "#0#2000#0#", AmountInserted is 0 and
                    ' AmountReturned is -20.00, so AmountReceived is 0 - (-20.00) = 20.00.
                    AmountInserted = CDec(regMain.Groups("AmntAdded").Value) / 100 * -1
                    Trace.WriteLine($"Dispensed: {AmountInserted:F2}", "Cashlogy")
                    AmountReturned = CDec(regMain.Groups("AmntDispensed").Value) / 100 * -1
                    Trace.WriteLine($"Added: {AmountReturned:F2}", "Cashlogy")
                    Trace.WriteLine($"Returned: {AmountReceived:F2}", "Cashlogy")
                Else
                    AmountInserted = CDec(regMain.Groups("AmntCharged").Value) / 100 'convert from cents to euros
                    Trace.WriteLine($"Inserted: {AmountInserted:F2}", "Cashlogy")
                    AmountReturned = CDec(regMain.Groups("AmntReturned").Value) / 100 'convert from cents to euros
                    Trace.WriteLine($"Returned: {AmountReturned:F2}", "Cashlogy")
                    Trace.WriteLine($"Received: {AmountReceived:F2}", "Cashlogy")
                End If
                ' Only the status text is kept as the warning; the amounts above are still stored.
                If strStatus.StartsWithAny(StringComparison.InvariantCultureIgnoreCase, {"WR", "ER"}) Then
                    UserWarnings = strStatus
                End If
            Else
                'cashlogy genericerror
                Throw New myAppException($"Error: {strStatus}")
            End If

            strRequest = ""
            strReply = ""
        Catch ex As Exception
            lError = True
            UserWarnings = ex.Message
            ' Runs before the Finally block's CloseConnection, so "#!#" still has an open stream.
            ' CancelTransaction swallows its own errors, so the message set above survives.
            CancelTransaction()
            Trace.WriteLine($"Error: {ex.GetFullErrorMessage}", "Cashlogy")
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer?.LogErrorToEventViewer(ex)
        Finally
            CloseConnection()
        End Try

        Return Not lError

    End Function
    ''' <summary>
    ''' The reply to "G" is not examined and nothing is returned; failures show only through
    ''' Progress and the event log.
    ''' </summary>
    Public Sub Backoffice()
        Trace.WriteLine("Starting Backoffice Command ...", "Cashlogy")
        Trace.WriteLine("Initialising variables ...", "Cashlogy")
        _AbortingTransaction = False
        Trace.WriteLine("Clearing values...", "Cashlogy")
        AmountInserted = 0D
        AmountReturned = 0D

        Try
            InitializeMachine()

            SendCommandAndGetReply("#G#1#1#1#1#1#1#1#1#1#1#1#1#1#")

        Catch ex As Exception
            CancelTransaction()
            Trace.WriteLine($"Error: {ex.GetFullErrorMessage}", "Cashlogy")
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer?.LogErrorToEventViewer(ex)
        Finally
            CloseConnection()
        End Try

    End Sub
    ''' <summary>
    ''' Because the abort flag never interrupts "#!#", this waits for a reply for up to
    ''' K_CancelReplyTimeout seconds after an abort.
    ''' </summary>
    Public Sub CancelTransaction()
        Try
            SendCommandAndGetReply("#!#")
        Catch ex As Exception
            Trace.WriteLine($"Error: {ex.GetFullErrorMessage}", "Cashlogy")
        End Try
    End Sub

    Private Sub InitializeMachine()
        Dim strReply As String

        Trace.WriteLine($"Opening new socket connection: {Settings.CashlogyIP}:{Settings.CashlogyPort}", "Cashlogy")

        ' A new client each time, since CloseConnection disposes the previous one.
        oClient = New System.Net.Sockets.TcpClient
        oClient.Connect(Settings.CashlogyIP, Settings.CashlogyPort)
        ' Uses IsConnected rather than Connected alone, so a peer that accepts and then closes at
        ' once is caught here.
        If Not IsConnected() Then
            Throw New myAppException("TCP Client Not connected!")
        End If

        oStream = oClient.GetStream()

        strReply = ""

        UserWarnings = ""

        'check if machine has connection or is in error
        strReply = SendCommandAndGetReply("#?#")
        ' Only this reply leads to initialisation; any other reply to "#?#" is taken as ready
        ' without further checks.
        If strReply.Equals("#ER:ILLEGAL#", StringComparison.InvariantCultureIgnoreCase) Then
            'initialise endpoint
            strReply = SendCommandAndGetReply("#I#")
            ' A good reply looks like "#0#1.25#": status 0, then a digit, a dot and one or two
            ' digits.
            If Not Regex.IsMatch(strReply, "^#0#\d\.\d{1,2}#$", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
                ' Escalates: first "#!#", and if the machine is still busy, "#Z#", whose reply is
                ' not checked. Both branches throw, so the caller must start again.
                If strReply.Equals("#ER:Busy#", StringComparison.InvariantCultureIgnoreCase) Then
                    strReply = SendCommandAndGetReply("#!#")
                    If strReply.Equals("#ER:Busy#", StringComparison.InvariantCultureIgnoreCase) Then
                        strReply = SendCommandAndGetReply("#Z#")
                        Throw New myAppException("Machine is in Error Sate / Busy. Resetted Machine! Please try again!")
                    End If
                    Throw New myAppException("Machine is busy. Cancelled operation! Please try again!")
                Else
                    Throw New myAppException($"Error: Invalid Operation: {strReply}")
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' The fields keep references to the disposed objects until the next InitializeMachine replaces
    ''' them.
    ''' </summary>
    Private Sub CloseConnection()
        Trace.WriteLine("Closing connection ...", "Cashlogy")
        'before exiting make sure to close the connection
        If oStream IsNot Nothing Then
            oStream.Close()
            oStream.Dispose()
        End If
        If oClient IsNot Nothing Then
            oClient.Close()
            oClient.Dispose()
        End If

        Trace.WriteLine("Transaction closed!", "Cashlogy")
    End Sub

    ''' <summary>
    ''' Needs the stream from InitializeMachine. It writes the request, waits for data, then reads
    ''' until a complete '#...#' reply has built up.
    ''' </summary>
    Private Function SendCommandAndGetReply(strRequest As String) As String
        Dim strReply As String = ""
        Dim bytesToWrite() As Byte
        If oStream.CanWrite Then
            Trace.WriteLine($">>> {strRequest}", "Cashlogy")
            ' No terminator is appended; the machine receives exactly the request text.
            bytesToWrite = (New System.Text.UTF8Encoding()).GetBytes(strRequest)
            oStream.Write(bytesToWrite, 0, bytesToWrite.Length)
        Else
            Throw New myAppException("Cannot write to Network Stream!")
        End If

        ' Raised once per command with Warning level, before the wait begins.
        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Waiting for reply!")

        ' Polls every 200 ms. The wait ends when data arrives, when the connection drops, on a cancel
        ' request for any command other than "#!#", or for "#!#" after K_CancelReplyTimeout seconds.
        Dim dtCancelDeadline As DateTime = If(strRequest.Equals("#!#", StringComparison.InvariantCultureIgnoreCase), DateTime.Now.AddSeconds(K_CancelReplyTimeout), DateTime.MaxValue)
        Do While oStream.DataAvailable = False 'wait for a reply...
            If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) OrElse _AbortingTransaction Then
                ' A cancel request never interrupts the cancel command. The abort flag stays set after
                ' AbortTransaction, and CancelTransaction must still be able to send "#!#".
                If Not strRequest.Equals("#!#", StringComparison.InvariantCultureIgnoreCase) Then
                    'cancel operation
                    Throw New myAppException("User cancelled the transaction manually!")
                End If
            End If
            ThrowIfWaitIsOver(dtCancelDeadline)
            Threading.Thread.Sleep(200)
        Loop

        If oStream.CanRead Then
            ' Each pass repeats the cancel and deadline checks, reads at most K_BufferSize bytes
            ' if any are waiting, and appends them. A reply split across reads keeps the loop
            ' going.
            Do
                If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) OrElse _AbortingTransaction Then
                    If Not strRequest.Equals("#!#", StringComparison.InvariantCultureIgnoreCase) Then
                        'cancel operation
                        Throw New myAppException("User cancelled the transaction manually!")
                    End If
                End If

                ThrowIfWaitIsOver(dtCancelDeadline)

                If oStream.DataAvailable Then
                    ' A VB array bound is the upper index, so this holds 1025 bytes, and Read
                    ' fills at most 1024 of them.
                    Dim myReadBuffer(K_BufferSize) As Byte
                    Dim numberOfBytesRead As Integer = oStream.Read(myReadBuffer, 0, K_BufferSize)
                    strReply += myReadBuffer.Take(numberOfBytesRead).ToArray.ToStringUTF8
                End If
            Loop Until Regex.IsMatch(strReply, "^#.*#$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Trace.WriteLine($"<<< {strReply}", "Cashlogy")
        Else
            Throw New myAppException("Cannot read from Network Stream!")
        End If

        Return strReply
    End Function
    ''' <summary>
    ''' Ends the wait for a reply when the connection has dropped, or past the cancel's deadline.
    ''' </summary>
    Private Sub ThrowIfWaitIsOver(dtCancelDeadline As DateTime)
        If Not IsConnected() Then
            Throw New myAppException("TCP Client Disconnected!")
        End If
        If DateTime.Now > dtCancelDeadline Then
            Throw New myAppException("No reply to the cancel command!")
        End If
    End Sub
    ''' <summary>
    ''' Poll with SelectRead returns True both when data is waiting and when the peer has closed. A
    ''' zero Available count tells the closed case apart.
    ''' </summary>
    Private Function IsConnected() As Boolean
        If oClient.Connected Then
            If oClient.Client.Poll(1, SelectMode.SelectRead) = True AndAlso oClient.Available = 0 Then
                'Not connected
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only ObjectDisposedException is swallowed here; any other exception reaches the caller.
    ''' </summary>
    Private Sub Log(ByVal oException As Exception)
        Try
            Me.oLogToEventViewer.LogErrorToEventViewer(oException)
        Catch disposedEx As ObjectDisposedException
        End Try
    End Sub
    Private Sub Log(ByVal msg As String)
        Try
            Me.oLogToEventViewer.LogInfoToEventViewer(msg)
        Catch disposedEx As ObjectDisposedException
        End Try
    End Sub

End Class
''' <summary>
''' The XML root element is clsPluginSettings, not the class name, so stored documents must use that
''' root.
''' </summary>
<XmlRoot("clsPluginSettings")> _
Public Class clsCashlogyPluginSettings
    Inherits myPropertyGridPropertiesClass

    ''' <summary>
    ''' XmlSerializer leaves out a property whose value equals its DefaultValue, so settings left at
    ''' their defaults are not written.
    ''' </summary>
    <DefaultValue(True)> _
    Public Property Enabled As Boolean = True

    <System.ComponentModel.DefaultValue(CByte(150))> _
    Public Property SortOrder As Byte = 150

    ''' <summary>
    ''' With no stored settings, the machine is reached at LocalHost on port 8092.
    ''' </summary>
    <DefaultValue("LocalHost")> _
    Public Property CashlogyIP As String = "LocalHost"
    <DefaultValue(8092)> _
    Public Property CashlogyPort As Integer = 8092

    <DefaultValue(8)>
    <Description("Timeout T0)")> _
    Public Property Timeout_T0 As Integer = 8

    <DefaultValue(150)>
    <Description("Timeout T1)")> _
    Public Property Timeout_T1 As Integer = 150

    <DefaultValue(45)>
    <Description("Timeout T2)")> _
    Public Property Timeout_T2 As Integer = 45

    <DefaultValue(2)>
    <Description("Timeout T3)")> _
    Public Property Timeout_T3 As Integer = 2

    <DefaultValue(8)>
    <Description("Timeout T4)")> _
    Public Property Timeout_T4 As Integer = 8

    ''' <summary>
    ''' An empty string yields default settings. ASCII encodes one byte per character, so
    ''' XMLString.Length matches the byte count, and non-ASCII characters become '?'.
    ''' </summary>
    Public Shared Function DeserializeFromXML(XMLString As String) As clsCashlogyPluginSettings
        Dim xmlSerial As XmlSerializer = New XmlSerializer(GetType(clsCashlogyPluginSettings))
        Dim theSerializedObject As clsCashlogyPluginSettings

        Using ms As New MemoryStream
            ms.Write(System.Text.Encoding.ASCII.GetBytes(XMLString),
            0, XMLString.Length)
            ms.Seek(0, SeekOrigin.Begin)
            If ms.Length > 0 Then
                theSerializedObject = CType(xmlSerial.Deserialize(ms), clsCashlogyPluginSettings)
            Else
                theSerializedObject = New clsCashlogyPluginSettings
            End If
            ms.Close()
        End Using

        Return theSerializedObject
    End Function
    ''' <summary>
    ''' Serializes the runtime type of the instance. If serializing throws, it breaks into the
    ''' debugger and returns whatever myString holds at that point.
    ''' </summary>
    Public Function SerializeToXML() As String
        Dim myString As String = ""
        Try
            ' Create an instance of the XmlSerializer specifying type.
            Dim serializer As XmlSerializer = New XmlSerializer([GetType]())
            Using myMemoryStream As New MemoryStream
                ' Writes the serialized data to the supplied stream
                serializer.Serialize(myMemoryStream, Me)
                myMemoryStream.Seek(0, SeekOrigin.Begin)
                ' The UTF-8 reader skips any byte order mark the serializer wrote at the start of
                ' the stream.
                myString = (New StreamReader(myMemoryStream, Encoding.UTF8)).ReadToEnd()
                myMemoryStream.Close()
            End Using
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return myString
    End Function

End Class
