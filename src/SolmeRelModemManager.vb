' Drives an AT-command modem over a serial port: it configures the modem, sends commands and
' text-mode SMS, and polls the modem's message list, reporting traffic through a log event and
' messages through a notification event. BeginCheck opens the port and registers doCheck on the
' thread pool, which runs whenever the shared AutoResetEvent is set or ten seconds pass.
' DataReceived sets that event only while no command is in progress. Each exchange with the modem
' runs while holding the Monitor on Port, and the NoLock methods assume their caller already holds
' it. SendAtCmd and SendSms signal the checker again after releasing the lock if unread bytes
' remain, so unsolicited output that arrived during a command is still processed.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading


Public Class SolmeRelModemManager

    ''' <summary>
    ''' Puerto serie para comunicar con el módem
    ''' </summary>
    Public ReadOnly Port As SerialPort

    ''' <summary>
    ''' Raised on the thread doing the I/O, either the caller or the thread-pool checker, often
    ''' while the port lock is held, for each line sent, each line received and each diagnostic
    ''' message.
    ''' </summary>
    Public Event CommnunicationLog(sender As SolmeRelModemManager,
                                   type As CommunicationLogTypes,
                                   text As String)

    ''' <summary>
    ''' ToModem and FromModem carry raw command and response text; ProcessError marks failures
    ''' caught in doCheck or when sending a deletion.
    ''' </summary>
    Public Enum CommunicationLogTypes
        Debug = 1
        ToModem = 2
        FromModem = 3
        ProcessError = 4
    End Enum

    Public Enum SmsNotificationTypes
        SmsSended = 1
        SmsReceived
    End Enum

    ''' <summary>
    ''' For SmsReceived the handler may set deleteReceivedSms to True to have doCheck send AT+CMGD
    ''' for that message index right after the event returns; for SmsSended a literal False is
    ''' passed, so any change the handler makes is discarded.
    ''' </summary>
    Public Event SmsNotification(sender As SolmeRelModemManager,
                                 type As SmsNotificationTypes,
                                 sms As ModemSms,
                                 ByRef deleteReceivedSms As Boolean)

    ''' <summary>
    ''' Holds one exchange: the command text, each received line in order with its line end removed
    ''' by ReadLine, the timeouts used, and whether it failed at transport or protocol level.
    ''' </summary>
    Public Class BasicModemResponse
        Public Enum ErrorTypes
            NoError
            NotResponding
            ProtocolError
        End Enum

        ''' <summary>
        ''' Comando; obviamente para los comentarios no rellena ningún comando
        ''' </summary>
        Public Command As String = Nothing

        ''' <summary>
        ''' Blank lines are kept; configureNoLock expects exactly a blank line followed by OK, hence
        ''' its test for a count of two.
        ''' </summary>
        Public Response As New List(Of String)

        ''' <summary>
        ''' Milliseconds; readResponse copies the first into Port.ReadTimeout for the initial read
        ''' and the second for follow-up reads.
        ''' </summary>
        Public FirstResponseTimeout As Int32 = 0
        Public CompleteResponseTimeout As Int32 = 0

        ''' <summary>
        ''' NotResponding means a read timed out or nothing arrived in time; ProtocolError means
        ''' data arrived in an unexpected shape.
        ''' </summary>
        Public ErrType As ErrorTypes = ErrorTypes.NoError

        Public ReadOnly Property LastResp As String
            Get
                If Me.Response.Count = 0 Then Return Nothing


                Return Me.Response(Me.Response.Count - 1)
            End Get
        End Property

        ''' <summary>
        ''' Only the final line is tested, and a recorded error always wins, so a failed exchange
        ''' never reads as OK even if an OK line was stored.
        ''' </summary>
        Public ReadOnly Property LastRespIsOk As Boolean
            Get
                If Me.HasError OrElse Me.Response.Count = 0 Then Return False

                Return Me.Response(Me.Response.Count - 1) = "OK"
            End Get
        End Property

        Public ReadOnly Property LastRespIsError As Boolean
            Get
                If Me.HasError OrElse Me.Response.Count = 0 Then Return False

                Return Me.Response(Me.Response.Count - 1) = "ERROR"
            End Get
        End Property

        ''' <summary>
        ''' Command stays Nothing for replies doCheck reads without sending anything.
        ''' </summary>
        Public ReadOnly Property UnsolicitedResponse As Boolean
            Get
                Return Me.Command Is Nothing
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Me.ErrType <> ErrorTypes.NoError
            End Get
        End Property

        ''' <summary>
        ''' Appends a visible [CR] marker after every line so blank lines show in one-line logs;
        ''' lines "" and "OK" give "[CR]OK[CR]".
        ''' </summary>
        Public ReadOnly Property FormattedResponse As String
            Get
                Dim sb As New StringBuilder()

                For Each l As String In Response
                    sb.Append(l)
                    sb.Append("[CR]")
                Next

                Return sb.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Parses a stored AT+CMGL reply from Response instead of reading the port, returning
        ''' Nothing unless the exchange ended in OK. The last two lines must be blank and OK; each
        ''' "+CMGL: " header starts a new message and the lines after it form its body. With eight
        ''' header pieces the length field tells when the body is complete; with six, Longitud
        ''' becomes Int32.MinValue and the body collects lines until the next header. Any parse
        ''' failure is rethrown as one ApplicationException carrying the inner message.
        ''' </summary>
        Public Function DecodifyCmglResponse() As List(Of ModemSms)

            If Me.HasError OrElse Not Me.LastRespIsOk Then Return Nothing


            Dim ret As New List(Of ModemSms)

            Try

                Dim smsAct As ModemSms = Nothing

                ' index is 1-based after the increment, so for six lines index 5 is the
                ' second-to-last line and index 6 the last.
                Dim index As Int32 = 0
                For Each resp As String In Me.Response
                    index += 1

                    If index = Me.Response.Count - 1 Then
                        If resp <> String.Empty Then
                            Throw New ApplicationException("Error verificando penúltima línea")
                        End If
                    ElseIf index = Me.Response.Count Then
                        If resp <> "OK" Then
                            Throw New ApplicationException("Error verificando última línea")
                        End If
                    ElseIf resp.StartsWith("+CMGL: ") Then

                        'guarda sms anterior
                        If smsAct IsNot Nothing Then ret.Add(smsAct)

                        smsAct = New ModemSms()

                        ''Nuevo sms
                        Dim l As String() = resp.Split(","c)
                        ' Splitting on commas also splits the quoted date and time, so a header
                        ' with the length field gives eight pieces: index, status, number, an
                        ' empty or alpha field, date, time, type, length; without the last two
                        ' there are six.
                        If l.Length <> 8 AndAlso l.Length <> 6 Then
                            Throw New ApplicationException("Longitud campos incorrecta: " + resp)
                        End If

                        ' "+CMGL: " is seven characters, so Substring(7) of "+CMGL: 3" leaves "3".
                        smsAct.Index = Int32.Parse(l(0).Substring(7))

                        ' Removes the first and last character, the quotes, so "\"REC READ\""
                        ' becomes REC READ.
                        l(1) = l(1).Substring(1, l(1).Length - 2)
                        Select Case l(1)
                            Case "REC READ"
                                smsAct.ModemStatus = ModemSms.SmsModemStatus.RecRead
                            Case "REC UNREAD"
                                smsAct.ModemStatus = ModemSms.SmsModemStatus.RecUnread
                            Case "STO READ"
                                smsAct.ModemStatus = ModemSms.SmsModemStatus.StoRead
                            Case "STO UNREAD"
                                smsAct.ModemStatus = ModemSms.SmsModemStatus.StoUnread
                            Case Else
                                Throw New ApplicationException("Estado mensaje desconocido: " + l(1))
                        End Select

                        If Not l(2).StartsWith("""") OrElse Not l(2).EndsWith("""") Then
                            Throw New ApplicationException("Número no entrecomillado")
                        End If
                        smsAct.Number = l(2).Substring(1, l(2).Length - 2)

                        If Not l(4).StartsWith("""") Then
                            Throw New ApplicationException("Fecha no empieza por comillas")
                        End If

                        ' The date piece keeps only its opening quote and the time piece only its
                        ' closing quote, because the comma between them split one quoted value.
                        smsAct.TimeStamp = DateTime.ParseExact(l(4).Substring(1), "yy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                        If Not l(5).EndsWith("""") Then
                            Throw New ApplicationException("Hora no terminal por comillas")
                        End If

                        ' Takes the first eight characters, hh:mm:ss, and ignores the rest of the
                        ' piece, including the closing quote.
                        smsAct.TimeStamp = smsAct.TimeStamp.Add(TimeSpan.Parse(l(5).Substring(0, 8)))

                        If l.Length = 8 Then
                            smsAct.Longitud = Int32.Parse(l(7))
                        Else
                            ' Int32.MinValue never equals a text length, so the completion check
                            ' below never fires and the body keeps growing until the next header
                            ' or the end.
                            smsAct.Longitud = Int32.MinValue
                        End If

                    ElseIf smsAct Is Nothing Then

                        ' Blank lines before the first header are skipped; any other text there is
                        ' rejected.
                        If resp = String.Empty Then
                            Continue For

                        Else
                            Throw New ApplicationException("Cuerpo de mensaje sin cabecera")

                        End If

                    Else

                        ' ReadLine split the body at line ends; lines are rejoined with a single
                        ' CR. Once the joined length equals the header length the message is
                        ' closed, so a further non-blank line before the next header is rejected
                        ' as a body without header.
                        If smsAct.Text Is Nothing Then
                            smsAct.Text = resp
                        Else
                            smsAct.Text &= vbCr & resp
                        End If

                        If smsAct.Text.Length = smsAct.Longitud Then
                            ret.Add(smsAct)
                            smsAct = Nothing
                        End If

                    End If
                Next

                ' Stores a message whose length never matched, which covers every six-field
                ' message and any body shorter than declared.
                If smsAct IsNot Nothing Then ret.Add(smsAct)

            Catch ex As Exception
                Throw New ApplicationException(String.Format("Error decodificando respuesta CMGL: {0}", ex.Message))

            End Try

            Return ret
        End Function
    End Class


    Public Class BasicSms
        Public Number As String
        Public TimeStamp As DateTime
        Public Text As String

        Public Overrides Function ToString() As String
            Return String.Format("Number: {0} TimeStamp: {1} Text: {2}",
                                 Number, TimeStamp, Text)
        End Function

    End Class

    ''' <summary>
    ''' Adds the modem storage index, storage status and declared body length; DirectlySended marks
    ''' messages built by SendSms, which carry index 0.
    ''' </summary>
    Public Class ModemSms
        Inherits BasicSms

        Public Enum SmsModemStatus
            RecUnread = 1
            RecRead
            StoUnread
            StoRead
            DirectlySended
        End Enum

        Public Index As Int32
        Public ModemStatus As SmsModemStatus

        ''' <summary>
        ''' Body length from the header's last field; Int32.MinValue when parsed from a six-field
        ''' header.
        ''' </summary>
        Public Longitud As Int32

        Public Overrides Function ToString() As String
            Return String.Format("Index: {0} ModemSt: {1} Longitud: {2} {3}",
                                 Index, ModemStatus, Longitud, MyBase.ToString)
        End Function

    End Class

    Shared Sub New()
        ' .NET da la página de códigos 850 (SendSms) sólo con este proveedor registrado.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Only subscribes to DataReceived on the supplied port; BeginCheck sets its parameters and
    ''' opens it.
    ''' </summary>
    Public Sub New(port As SerialPort)
        Me.Port = port
        AddHandler Port.DataReceived, AddressOf dataReceived
    End Sub

    Public Sub New()
        Me.Port = New SerialPort()
        AddHandler Port.DataReceived, AddressOf dataReceived
    End Sub

    ''' <summary>
    ''' Wakes doCheck through the thread-pool registration; being auto-reset, several Signal calls
    ''' before doCheck runs collapse into one run.
    ''' </summary>
    Private ReadOnly are As New AutoResetEvent(False)
    ''' <summary>
    ''' Not Nothing while the checker is registered; IsChecking reports exactly this.
    ''' </summary>
    Private rwh As RegisteredWaitHandle = Nothing

    ''' <summary>
    ''' While True, DataReceived does not signal the checker, because the arriving bytes belong to
    ''' the running command.
    ''' </summary>
    Private sendingCommand As Boolean = False
    ''' <summary>
    ''' Cleared by BeginCheck and when readMessagesNoLock sees its own command text come back;
    ''' doCheck reruns setup whenever it is False, and SendAtCmd sends nothing until it is True.
    ''' </summary>
    Private configured As Boolean = False

    ''' <summary>
    ''' Sends one AT command, waiting up to lockTimeout for the port lock and throwing if it cannot
    ''' get it. When the modem is not configured it sends nothing, returns a NotResponding result
    ''' and signals the checker so setup runs. With esperaOkOrError False only the first burst of
    ''' lines is read; a negative firstResponseTimeout writes without reading.
    ''' </summary>
    Public Function SendAtCmd(cmd As String,
                              esperaOkOrError As Boolean,
                              Optional firstResponseTimeout As Int32 = 3000,
                              Optional completeResponseTimeout As Int32 = 3000,
                              Optional lockTimeout As Int32 = 3000) As BasicModemResponse

        Dim res As BasicModemResponse = Nothing
        Dim wakeCheck = False

        ' puertoBloqueado always throws, so the Try and its Monitor.Exit are reached only once the
        ' lock is held.
        If Not Monitor.TryEnter(Port, lockTimeout) Then puertoBloqueado()
        Try

            If Me.configured Then
                res = Me.sendAtCmdNoLock(cmd, esperaOkOrError, firstResponseTimeout, completeResponseTimeout)

                ' Bytes still unread after the reply are unsolicited output that DataReceived did
                ' not signal because sendingCommand was set.
                wakeCheck = (Port.BytesToRead > 0)
            Else
                res = New BasicModemResponse()
                res.Command = cmd
                res.FirstResponseTimeout = firstResponseTimeout
                res.CompleteResponseTimeout = completeResponseTimeout

                res.ErrType = BasicModemResponse.ErrorTypes.NotResponding

                wakeCheck = True
            End If
        Finally
            Monitor.Exit(Port)
        End Try

        ' Signalled after releasing the lock, because doCheck's TryEnter does not wait and would
        ' skip the run if the lock were still held.
        If wakeCheck Then Signal()

        Return res
    End Function


    ''' <summary>
    ''' Writes the command and collects lines into a new response, with the caller already holding
    ''' the port lock. The first read waits up to firstResponseTimeout; then, if OK or ERROR is
    ''' expected and not yet seen, it keeps reading while less than completeResponseTimeout has
    ''' passed since that first read ended. Each read can block for a full CompleteResponseTimeout,
    ''' so the total wait can exceed the sum of both values. sendingCommand is restored, not
    ''' cleared, so nested calls from doCheck leave it True.
    ''' </summary>
    Private Function sendAtCmdNoLock(cmd As String,
                                     esperaOkOrError As Boolean,
                                     Optional firstResponseTimeout As Int32 = 3000,
                                     Optional completeResponseTimeout As Int32 = 3000) As BasicModemResponse

        Dim ret As New BasicModemResponse()

        Dim previousSendingCommand = Me.sendingCommand

        Try

            Me.sendingCommand = True

            ret.Command = cmd
            ret.FirstResponseTimeout = firstResponseTimeout
            ret.CompleteResponseTimeout = completeResponseTimeout

            raiseLog(CommunicationLogTypes.ToModem, cmd)
            Port.WriteLine(cmd)

            If firstResponseTimeout < 0 Then Return ret

            readResponse(ret, True)

            Dim tAct = Now

            While True

                ' Stops at once when no terminator is required; otherwise at a timeout or once the
                ' last line is OK or ERROR.
                If Not esperaOkOrError OrElse ret.HasError OrElse ret.LastRespIsOk OrElse ret.LastRespIsError Then
                    Exit While
                End If

                Dim tNow = Now

                If tNow.Subtract(tAct).Duration().TotalMilliseconds < completeResponseTimeout Then
                    readResponse(ret, False)
                Else
                    Exit While
                End If

            End While

        Finally
            Me.sendingCommand = previousSendingCommand
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reads lines into cmd with ReadLine, which splits at Port.NewLine, set to CRLF by BeginCheck.
    ''' When nothing is pending after a line it waits 100 ms and continues only if more bytes
    ''' arrived, so a reply sent in short bursts is still collected. On a ReadLine timeout, leftover
    ''' bytes without a line end become a final line; if none remain, cmd is marked NotResponding
    ''' even when some lines had arrived.
    ''' </summary>
    Private Sub readResponse(cmd As BasicModemResponse,
                             firstResponse As Boolean)

        If firstResponse Then
            Port.ReadTimeout = cmd.FirstResponseTimeout
        Else
            Port.ReadTimeout = cmd.CompleteResponseTimeout
        End If

        Try
            Dim emptyLineReaded As Boolean = False
            Do
                Dim l As String = Port.ReadLine()
                cmd.Response.Add(l)

                raiseLog(CommunicationLogTypes.FromModem, l)

                ' Exit Try and Exit Sub end the method the same way here, since nothing follows
                ' the Try block.
                If emptyLineReaded Then
                    If l = "OK" Then
                        Exit Try
                    ElseIf l = "ERROR" Then
                        Exit Sub
                    End If
                End If

                ' Only the line just before counts: a blank line then OK ends the read, while OK
                ' after a text line does not.
                emptyLineReaded = (l = String.Empty)

                If Port.BytesToRead <= 0 Then Threading.Thread.Sleep(100)

            Loop While Port.BytesToRead > 0

        Catch toEx As TimeoutException
            If Port.BytesToRead > 0 Then
                'No hay [CR] al final --> Recogemos lo que haya y nos vamos
                Dim l As String = Port.ReadExisting()
                cmd.Response.Add(l)
                raiseLog(CommunicationLogTypes.Debug, "Respuesta sin [CR]: " + l)
                ' ErrType stays NoError here, so the partial text becomes the last response line.
                Exit Sub
            End If

            If (cmd.Response.Count > 0) Then
                raiseLog(CommunicationLogTypes.Debug, "Timeout completando respuesta!")
            Else
                raiseLog(CommunicationLogTypes.Debug, "Módem no responde!")
            End If

            ' Set even when lines were collected, so HasError hides any stored OK or ERROR from
            ' the Last* properties.
            cmd.ErrType = BasicModemResponse.ErrorTypes.NotResponding

        End Try
    End Sub

    Private Sub puertoBloqueado()
        Throw New ApplicationException("Timeout intentando obtener acceso exclusivo al módem")
    End Sub

    ''' <summary>
    ''' Restarts monitoring on the named port at 8 data bits, no parity, one stop bit, no handshake
    ''' and CRLF line ends, after removing any earlier registration and closing the port. The
    ''' checker is registered with a ten-second timeout and repeated execution, then signalled at
    ''' once so the first doCheck runs setup without waiting. If Port.Open throws, nothing is
    ''' registered.
    ''' </summary>
    Public Sub BeginCheck(portName As String, Optional baudRate As Int32 = 115200)

        EndCheck()

        Port.PortName = portName
        Port.BaudRate = baudRate
        Port.Parity = Parity.None
        Port.DataBits = 8
        Port.StopBits = StopBits.One
        Port.NewLine = vbCrLf
        Port.Handshake = Handshake.None

        Port.Open()

        Me.configured = False
        Me.rwh = ThreadPool.RegisterWaitForSingleObject(are, AddressOf doCheck, Me, 10000, False)

        raiseLog(CommunicationLogTypes.Debug, "Begin check!")

        Signal()

    End Sub

    ''' <summary>
    ''' Unregisters the checker and closes the port. When Unregister returns False it throws with
    ''' rwh already cleared and the port still open.
    ''' </summary>
    Public Sub EndCheck()
        If Me.rwh IsNot Nothing Then
            Dim rwhAct = Me.rwh
            Me.rwh = Nothing
            If Not rwhAct.Unregister(are) Then
                Throw New ApplicationException("Error finalizando chequeo")
            End If
            raiseLog(CommunicationLogTypes.Debug, "End check!")
        End If

        If Port.IsOpen Then
            Port.Close()
        End If
    End Sub

    Public ReadOnly Property IsChecking As Boolean
        Get
            Return Me.rwh IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs setup with the port lock held: up to 30 attempts, each raising RTS and DTR, discarding
    ''' both buffers and any buffered input, then sending ATE0. An attempt proceeds only when a
    ''' command answers with exactly two lines ending in OK; AT+CNMI=2,1,0,0,0 and then AT+CSDH=1
    ''' follow, and once CNMI succeeds the CSDH result alone decides, with no further attempt. A
    ''' timeout on ATE0 gives up at once; an ERROR waits one second before the next attempt.
    ''' </summary>
    Private Function configureNoLock() As Boolean
        Dim res As BasicModemResponse = New BasicModemResponse()

        Me.configured = False
        Try
            For i = 1 To 30

                Me.Port.RtsEnable = True
                Me.Port.DtrEnable = True
                ' With a threshold of five, DataReceived fires only once at least five bytes are
                ' buffered.
                Me.Port.ReceivedBytesThreshold = 5

                Port.DiscardInBuffer()
                Port.DiscardOutBuffer()
                Me.Port.ReadExisting()

                res = Me.sendAtCmdNoLock("ATE0", True, 1000, 3000)
                If res.HasError Then Return False

                ' Exactly two lines, blank then OK; any extra line, such as an echo of the
                ' command, fails the attempt and the loop sends ATE0 again.
                If res.LastRespIsOk AndAlso res.Response.Count = 2 Then

                    res = Me.sendAtCmdNoLock("AT+CNMI=2,1,0,0,0", True, 3000, 3000)

                    If res.LastRespIsOk AndAlso res.Response.Count = 2 Then

                        res = Me.sendAtCmdNoLock("AT+CSDH=1", True, 3000, 3000)

                        configured = res.LastRespIsOk
                        Return configured
                    End If
                End If

                If res.LastRespIsError Then Threading.Thread.Sleep(1000)

            Next i

        Finally
            ' The logged ErrType is NoError when attempts ended on ERROR or a wrong line count
            ' rather than a timeout.
            If Not Me.configured Then
                raiseLog(CommunicationLogTypes.Debug, String.Format("Error configurando el módem: {0}", res.ErrType))
            End If
        End Try

        Return Me.configured

    End Function


    ''' <summary>
    ''' Thread-pool callback, run when the event is set (timedOut False) or after ten idle seconds
    ''' (timedOut True). If another thread holds the port lock it returns at once. Holding the lock,
    ''' it runs setup if needed, then lists messages when unsolicited data contains a +CMTI notice
    ''' for SIM storage, on any signalled run with nothing pending, or on a timeout more than 300
    ''' seconds after the last listing. Each listed message is reported and optionally deleted, and
    ''' another run is signalled if bytes arrived meanwhile.
    ''' </summary>
    Private Sub doCheck(st As Object, timedOut As Boolean)
        ' Static, so it persists across runs for this instance; Nothing is DateTime.MinValue, so
        ' the first timed-out run after setup always lists messages.
        Static lastClearSmsTime As DateTime = Nothing

        Dim repetir As Boolean = False

        If Not Monitor.TryEnter(port) Then Exit Sub
        Try
            ' Kept True for the whole run so bytes this run reads do not signal another run;
            ' cleared in Finally.
            Me.sendingCommand = True

            If Not Me.configured Then
                lastClearSmsTime = Nothing

                If Not configureNoLock() Then Exit Sub
            End If

            Dim res As BasicModemResponse = New BasicModemResponse()
            Dim readSmsList As Boolean = False

            ' Data waiting before anything was sent is unsolicited; it is read with a one-second
            ' timeout and, as Command stays Nothing, counts as an unsolicited response.
            If port.BytesToRead > 0 Then
                ''Respuesta inesperada
                res.FirstResponseTimeout = 1000
                readResponse(res, True)
                If res.HasError Then
                    raiseLog(CommunicationLogTypes.ProcessError, "Error en 'unexpected response': " & res.ErrType.ToString)
                Else
                    For Each l As String In res.Response
                        If l = String.Empty Then

                        ElseIf l.StartsWith("+CMTI: ""SM"",") Then

                            readSmsList = True
                        Else
                            raiseLog(CommunicationLogTypes.Debug, String.Format("Respuesta no esperada: {0}", l))

                        End If
                    Next
                End If
            Else
                If timedOut Then
                    ' Timeouts come every ten seconds, so with no signals the list is read about
                    ' once every five minutes.
                    readSmsList = Now.Subtract(lastClearSmsTime).Duration.TotalSeconds > 300
                Else
                    readSmsList = True
                End If
            End If


            If readSmsList Then
                Dim smsList As New List(Of ModemSms)
                res = readMessagesNoLock(smsList)

                ' Messages are reported only when the listing ended in OK, yet lastClearSmsTime
                ' advances whenever readMessagesNoLock returns.
                If res.LastRespIsOk Then
                    For Each sms In smsList
                        Dim deleteSms = False
                        RaiseEvent SmsNotification(Me,
                                                   SmsNotificationTypes.SmsReceived,
                                                   sms,
                                                   deleteSms)

                        If deleteSms Then
                            ' Runs in the same locked run, so the deletion completes before any
                            ' other command can use the port.
                            deleteMessageNoLock(sms.Index)
                        End If
                    Next
                End If

                lastClearSmsTime = Now

            End If

            ''Comprueba si hay más datos
            repetir = port.BytesToRead > 0
        Catch ex As Exception
            ' Exceptions, including ReadLine timeouts and parse failures from readMessagesNoLock,
            ' are only logged; the lock is still released and the next signal or timeout tries
            ' again.
            raiseLog(CommunicationLogTypes.ProcessError, "Error en doCheck: " & ex.Message)

        Finally
            Monitor.Exit(port)
            Me.sendingCommand = False

        End Try

        If repetir Then Signal()

    End Sub

    Private Sub raiseLog(type As CommunicationLogTypes, text As String)
        RaiseEvent CommnunicationLog(Me, type, text)
    End Sub


    ''' <summary>
    ''' With nothing pending on the port, a run triggered this way lists all stored messages.
    ''' </summary>
    Public Sub Signal()
        are.Set()
    End Sub


    ''' <summary>
    ''' Runs on the serial port's event thread; it only wakes the checker and never reads.
    ''' </summary>
    Private Sub dataReceived(sender As Object,
                             e As SerialDataReceivedEventArgs)

        If Not Me.sendingCommand Then Signal()

    End Sub

    ''' <summary>
    ''' Sends AT+CMGD for one storage index and only logs the outcome; nothing is returned, so
    ''' callers cannot tell whether the deletion succeeded.
    ''' </summary>
    Private Sub deleteMessageNoLock(index As Int32)
        Dim cmdResp As BasicModemResponse = Nothing

        raiseLog(CommunicationLogTypes.Debug, "Borrando SMS índice " & index.ToString)

        cmdResp = Me.sendAtCmdNoLock("AT+CMGD=" & index.ToString, True, 3000, 3000)
        If cmdResp.HasError Then
            raiseLog(CommunicationLogTypes.ProcessError, "Error enviando comando BORRADO SMS: " & cmdResp.ErrType.ToString)

        ElseIf cmdResp.LastRespIsError Then
            raiseLog(CommunicationLogTypes.Debug, "Error borrando SMS")
        ElseIf Not cmdResp.LastRespIsOk Then
            raiseLog(CommunicationLogTypes.Debug, "Respuesta desconocida borrando SMS")
        Else
            raiseLog(CommunicationLogTypes.Debug, "SMS borrado correctamente!")

        End If

    End Sub

    ''' <summary>
    ''' Sends one text-mode SMS: writes AT+CMGS with the number, waits up to five seconds for the
    ''' modem's prompt, then writes the text ended by EndMsgChar and waits for OK. The port encoding
    ''' is switched to code page 850 before writing and is not restored, and configured is not
    ''' checked. On OK it raises SmsSended with a ModemSms built locally rather than read back from
    ''' the modem.
    ''' </summary>
    Public Function SendSms(tlf As String,
                            text As String,
                            confirmationRequest As Boolean,
                            Optional lockTimeout As Int32 = 3000) As BasicModemResponse

        Dim BeginMsgExpression As String = "AT+CMGS=""{0}"",{1}"
        Dim EndMsgChar As Char = Chr(&H1A)

        port.Encoding = Encoding.GetEncoding(850)

        ' {1} receives vbCr and the line goes out through Write, not WriteLine, so the command
        ' ends in a single CR.
        Dim cmd As String = String.Format(BeginMsgExpression, tlf, vbCr)
        Dim res As New BasicModemResponse()

        If Not Monitor.TryEnter(port, lockTimeout) Then puertoBloqueado()
        Try

            Me.sendingCommand = True

            res.FirstResponseTimeout = 5000
            res.CompleteResponseTimeout = 5000

            'Enviamos el 'begin'
            raiseLog(CommunicationLogTypes.ToModem, cmd)
            port.Write(cmd)

            ''Espera confirmación
            Dim tIni As DateTime = Now

            Do
                ' The expected prompt, CRLF then "> ", is four characters, so nothing is read
                ' until that many bytes arrive; whatever has arrived then must equal it exactly,
                ' otherwise the text is never written and the result is ProtocolError.
                If port.BytesToRead >= 4 Then
                    port.ReadTimeout = res.CompleteResponseTimeout
                    cmd = port.ReadExisting() 'Para chequearlo abajo
                    res.Response.Add(cmd)
                    raiseLog(CommunicationLogTypes.FromModem, cmd)
                    If cmd = vbCrLf & "> " Then 'Todo bien
                        Exit Do
                    End If

                    raiseLog(CommunicationLogTypes.Debug, "Fallo de protocolo enviando SMS")
                    res.ErrType = BasicModemResponse.ErrorTypes.ProtocolError
                    Return res
                End If

                Threading.Thread.Sleep(100)

            Loop While Now.Subtract(tIni).Duration.TotalMilliseconds <= res.FirstResponseTimeout

            ' Sin prompt no se escribe el texto
            If res.Response.Count = 0 Then
                ' Reached only when fewer than four bytes arrived within FirstResponseTimeout.
                raiseLog(CommunicationLogTypes.Debug, "Sin prompt del módem enviando SMS")
                res.ErrType = BasicModemResponse.ErrorTypes.NotResponding
                Return res
            End If

            If confirmationRequest Then
                ' The reported ModemSms keeps the text without the "*N#" prefix.
                cmd = "*N#" & text & EndMsgChar
            Else
                cmd = text & EndMsgChar
            End If

            Dim sms = New ModemSms()
            sms.Index = 0
            sms.Text = text
            sms.Longitud = sms.Text.Length
            sms.ModemStatus = ModemSms.SmsModemStatus.DirectlySended
            sms.Number = tlf
            sms.TimeStamp = Now

            raiseLog(CommunicationLogTypes.ToModem, cmd)
            ' WriteLine appends CRLF after EndMsgChar, so two more bytes follow the terminator.
            port.WriteLine(cmd)

            ' res already holds the prompt line; the OK test looks only at the last line read
            ' here.
            readResponse(res, True)
            If Not res.HasError AndAlso res.LastRespIsOk Then
                raiseLog(CommunicationLogTypes.Debug, "SMS enviado correctamente!")
                RaiseEvent SmsNotification(Me,
                                           SmsNotificationTypes.SmsSended,
                                           sms,
                                           False)
            Else
                raiseLog(CommunicationLogTypes.Debug, "Error enviando SMS!")
            End If

        Finally
            Monitor.Exit(port)

            Me.sendingCommand = False
        End Try

        ''Miramos si quedan comandos para despertar
        If port.BytesToRead > 0 Then Signal()

        Return res

    End Function

    ''' <summary>
    ''' Sends AT+CMGL="ALL" and reads the reply straight from the port with the lock held. Each
    ''' "+CMGL: " header must split into eight pieces and is followed by a body read byte by byte
    ''' for exactly its declared length plus CRLF, so bodies containing line breaks stay whole.
    ''' Blank lines are skipped, OK or ERROR ends the list, and any other line ends it with
    ''' ProtocolError. Parse errors and ReadLine timeouts propagate to the caller instead of being
    ''' recorded.
    ''' </summary>
    Private Function readMessagesNoLock(ByRef smsList As List(Of ModemSms)) As BasicModemResponse

        raiseLog(CommunicationLogTypes.Debug, "Leyendo lista SMS...")

        Dim res As New BasicModemResponse()

        res.FirstResponseTimeout = 5000
        res.CompleteResponseTimeout = 60000
        res.Command = "AT+CMGL=""ALL"""

        raiseLog(CommunicationLogTypes.ToModem, res.Command)
        port.WriteLine(res.Command)

        Dim iniTime As DateTime = Now

        ' smsList is ByRef, so a Nothing argument is replaced by a new list the caller receives;
        ' an existing list is emptied, never appended to.
        If smsList Is Nothing Then
            smsList = New List(Of ModemSms)
        Else
            smsList.Clear()
        End If


        ' Only the arrival of the first byte is timed here; ReadLine below uses whatever
        ' ReadTimeout the port already has until a header sets it to one second.
        Do
            Dim nowTime As DateTime = Now

            If nowTime.Subtract(iniTime).Duration.TotalMilliseconds > res.FirstResponseTimeout Then
                'Timeout!
                res.ErrType = BasicModemResponse.ErrorTypes.NotResponding
                Return res
            End If
        Loop While port.BytesToRead = 0

        Dim ln As String
        Do
            ln = port.ReadLine
            raiseLog(CommunicationLogTypes.FromModem, ln)
            res.Response.Add(ln)

            If ln.StartsWith("+CMGL: ") Then
                Dim sms As ModemSms = New ModemSms()

                Dim l As String() = ln.Split(","c)
                ' Eight pieces because the quoted date and time are split by their inner comma;
                ' l(7) is the length the byte-level read below depends on.
                If l.Length <> 8 Then
                    Throw New ApplicationException("Longitud campos incorrecta: " & ln)
                End If

                sms.Index = Int32.Parse(l(0).Substring(7))

                l(1) = l(1).Substring(1, l(1).Length - 2)
                Select Case l(1)
                    Case "REC READ" : sms.ModemStatus = ModemSms.SmsModemStatus.RecRead
                    Case "REC UNREAD" : sms.ModemStatus = ModemSms.SmsModemStatus.RecUnread
                    Case "STO READ" : sms.ModemStatus = ModemSms.SmsModemStatus.StoRead
                    Case "STO UNREAD" : sms.ModemStatus = ModemSms.SmsModemStatus.StoUnread
                    Case Else
                        Throw New ApplicationException("Estado mensaje desconocido: " & l(1))
                End Select

                If Not l(2).StartsWith("""") OrElse Not l(2).EndsWith("""") Then
                    Throw New ApplicationException("Número no entrecomillado")
                End If
                sms.Number = l(2).Substring(1, l(2).Length - 2)

                If Not l(4).StartsWith("""") Then
                    Throw New ApplicationException("Fecha no empieza por comillas")
                End If

                sms.TimeStamp = DateTime.ParseExact(l(4).Substring(1), "yy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                If Not l(5).EndsWith("""") Then
                    Throw New ApplicationException("Hora no terminal por comillas")
                End If
                sms.TimeStamp = sms.TimeStamp.Add(TimeSpan.Parse(l(5).Substring(0, 8)))

                sms.Longitud = Int32.Parse(l(7))

                ''Lee el cuerpo del sms
                Dim tAct As DateTime = Now, tNow As DateTime

                ' A header declaring length 12 makes the loop read 14 bytes, the body plus CRLF,
                ' within three seconds; Chr turns each byte into one character, so the declared
                ' length is matched in bytes.
                port.ReadTimeout = 1000
                Dim strb As New StringBuilder(sms.Longitud)
                Do
                    While port.BytesToRead > 0 AndAlso strb.Length < sms.Longitud + 2
                        strb.Append(Chr(port.ReadByte))
                    End While

                    If strb.Length = sms.Longitud + 2 Then
                        Exit Do
                    End If

                    tNow = Now
                    If tNow.Subtract(tAct).Duration.TotalMilliseconds > 3000 Then
                        'Timeout
                        res.ErrType = BasicModemResponse.ErrorTypes.NotResponding
                        Return res
                    End If

                    Threading.Thread.Sleep(100)
                Loop

                'Comprueba si el fin de línea corresponde a \r\n de fin de respuesta 
                l(1) = strb.ToString()
                ' The two bytes after the declared length must be CRLF; otherwise the listing
                ' stops with ProtocolError, keeping messages already parsed.
                If l(1).Substring(sms.Longitud, 2) = vbCrLf Then
                    'No hay un NewLine dentro del propio contenido del SMS --> 
                    l(1) = l(1).Substring(0, sms.Longitud)
                Else
                    res.ErrType = BasicModemResponse.ErrorTypes.ProtocolError
                    Exit Do
                End If

                ' The body is one Response entry, so Response alternates header and body lines.
                raiseLog(CommunicationLogTypes.FromModem, l(1))
                res.Response.Add(l(1))

                sms.Text = l(1)

                smsList.Add(sms)
            ElseIf ln = String.Empty Then
                raiseLog(CommunicationLogTypes.Debug, "Ignorando línea en blanco!")
            ElseIf ln = "OK" Then
                Exit Do
            ElseIf ln = "ERROR" Then
                Exit Do
            ElseIf ln.StartsWith("+CMTI: ") Then
                ''Respuesta inesperada. La más común: Cuando el módem recive un SMS envía la notificación +CMTI.
                '' Pero también puede ser la respuesta de un comando en modo texto tras el evento "+CTMI"
                If smsList.Count = 0 AndAlso res.Response.Count = 2 Then

                    ''El módem envió una notificación automáticamente
                    res.Response.Clear()
                    ' Count 2 means the notice followed exactly one earlier line; clearing
                    ' Response drops both so the stored reply starts fresh.
                    raiseLog(CommunicationLogTypes.Debug, "Ignorando aviso de SMS!")
                Else
                    res.ErrType = BasicModemResponse.ErrorTypes.ProtocolError
                    Exit Do
                End If
            Else
                res.ErrType = BasicModemResponse.ErrorTypes.ProtocolError
                ' A line beginning with the command text is treated as an echo: configured is
                ' cleared so the next doCheck run repeats setup, which sends ATE0.
                If res.LastResp IsNot Nothing AndAlso res.LastResp.StartsWith(res.Command) Then
                    configured = False
                End If

                Exit Do
            End If
        Loop

        If res.ErrType = BasicModemResponse.ErrorTypes.NoError Then
            raiseLog(CommunicationLogTypes.Debug, String.Format("Leídos {0} mensaje(s)", smsList.Count))
        Else
            raiseLog(CommunicationLogTypes.Debug, "Error leyendo mensajes: " & res.ErrType.ToString)

            ' After a protocol error the unread remainder is moved into Response so the next read
            ' does not start inside this reply.
            If res.ErrType = BasicModemResponse.ErrorTypes.ProtocolError AndAlso port.BytesToRead > 0 Then
                res.Response.Add(port.ReadExisting())
            End If
        End If

        Return res

    End Function

End Class
