' Links an SMS modem to a SQL Server Compact database: each SMS the modem reports as sent or
' received is classified, stored in the Sms table and, when it is a delivery confirmation, tied to
' the earlier sent message whose status it updates. BeginCheck stores the connection string and
' the confirmation definitions, creates the connection and starts the modem manager. The modem
' manager then raises SmsNotification, handled by ModemManager_SmsNotification, which opens the
' connection and runs the lookup, insert and update in one transaction. Received text is tested
' against the SmsConfirmationRegExp list in order, and the first match decides the confirmation
' type. Outcomes are reported through the Debug, SmsNotification and SmsSendStatusChanged events
' and through the ByRef delete flag, while SendSms prefixes the country code to nine-digit numbers
' before handing them to the modem manager.
Imports System.Data.SqlServerCe

Public Class SolmeRelControlManager
    ''' <summary>
    ''' Compared with SqlCeException.NativeError after the insert; a match is treated as an SMS
    ''' already stored, not as a failure.
    ''' </summary>
    Private Const SSCE_M_KEYDUPLICATE As Integer = 25016
    Public Sub New()
        ' Reassigning the WithEvents field attaches the Handles clause of
        ' ModemManager_SmsNotification to this instance.
        modemManager = New SolmeRelModemManager()
    End Sub


    ''' <summary>
    ''' Devuelve el objeto SolmeRelModemManager utilizado para comunicacion delbajo nivel con el modem
    ''' </summary>
    Public ReadOnly Property SmsModemManager() As SolmeRelModemManager
        Get
            ' Returns the same instance this class drives, so callers share its port state and
            ' IsChecking value.
            Return modemManager
        End Get
    End Property

#Region "Control de intercambio de SMS"
    ''' <summary>
    ''' Indica la situación confirmación relativa a un SMS
    ''' </summary>
    Public Class RegisterSms
        Inherits SolmeRelModemManager.BasicSms
        ''' <summary>
        ''' Stored in the Type column as a byte via CByte; lookups for confirmations search rows of
        ''' type Sended (2).
        ''' </summary>
        Public Enum SmsRegisterTypes
            Received = 1
            Sended = 2
            DeliveringConfirmation = 3
            DeliveredConfirmation = 4
        End Enum
        ''' <summary>
        ''' Stored in the SendStatus column as a byte; new rows are always inserted with NULL, which
        ''' selectReferenceId reads back as Unknow.
        ''' </summary>
        Public Enum SmsSendStatus
            Unknow = 0
            Delivering = 1
            Delivered = 2
        End Enum
        ''' <summary>
        ''' Integer.MinValue marks "not assigned" for Id and ReferenceId; on insert a ReferenceId of
        ''' MinValue is written as DBNull.
        ''' </summary>
        Public Id As Integer = Integer.MinValue
        ''' <summary>
        ''' 0 is not a named member; it stays 0 unless the notification handler sets it, which it
        ''' only does for sent and received notifications.
        ''' </summary>
        Public RegisterType As SmsRegisterTypes = CType(0, SmsRegisterTypes)
        Public SendStatus As SmsSendStatus = SmsSendStatus.Unknow
        ''' <summary>
        ''' Set to Now just before the insert.
        ''' </summary>
        Public Inserted As Date = Date.MinValue
        Public ReferenceId As Integer = Integer.MinValue

        ''' <summary>
        ''' Crea un nuevo objeto SmsRegister a partir de otro objeto ModemSmsRegister
        ''' </summary>
        ''' <param name="sms">Menssaje sms en base al cual se crea el objeto</param>
        Public Sub New(ByVal sms As SolmeRelModemManager.ModemSms)
            Me.Number = sms.Number
            Me.Text = sms.Text
            Me.TimeStamp = sms.TimeStamp
            ' Dropping the leading "+" ("+34600000000" becomes "34600000000") keeps stored numbers
            ' in the same form as the stripped confirmation number used in the lookup.
            If Me.Number.StartsWith("+") Then Me.Number = Me.Number.Substring(1)
        End Sub
        ''' <summary>
        ''' Used when rebuilding the updated sent row from the database for SmsSendStatusChanged.
        ''' </summary>
        Public Sub New()
            'Solo se usa en en caso de leer datos de la base de datos
        End Sub
        Public Overrides Function ToString() As String
            ' The type, send status and insert time come first, followed by whatever the base
            ' class returns.
            Return String.Format("Tipo: {0} EstadoEnvío: {1} Insertado: {2} {3}", Me.RegisterType, Me.SendStatus, Me.Inserted, MyBase.ToString())
        End Function
    End Class


    ''' <summary>
    ''' Indica el tipo de confirmación recibida
    ''' </summary>
    Public Class SmsConfirmationRegExp
        Public Enum ConfirmationTypes
            NoConfirmation
            DeliveringConfirmation
            DeliverdConfirmation
        End Enum
        ''' <summary>
        ''' RegExpStr is run over the whole text, Occurrence is the 1-based index of the match to
        ''' use, and Format is the ParseExact pattern for date and time items (not used for the
        ''' number).
        ''' </summary>
        Public Structure ItemDefinition
            Public RegExpStr As String
            Public Occurrence As Integer
            Public Format As String
        End Structure
        Public Structure SmsConfirmationData
            Public ConfirmationType As ConfirmationTypes
            Public Sended As Date
            Public Delivered As Date
            Public Number As String
        End Structure
        ''' <summary>
        ''' Returned when RegExp matches; it also decides how far Eval reads: a delivering
        ''' confirmation stops after the sending time, a delivered one also reads the delivery date
        ''' and time.
        ''' </summary>
        Public ConfirmationType As ConfirmationTypes
        ''' <summary>
        ''' Must be set before Eval is called; only this pattern decides whether the text is a
        ''' confirmation of this kind.
        ''' </summary>
        Public RegExp As System.Text.RegularExpressions.Regex = Nothing

        Public SendedDateDefinition As ItemDefinition
        Public SendedTimeDefinition As ItemDefinition
        Public DeliveredDateDefinition As ItemDefinition
        Public DeliveredTimeDefinition As ItemDefinition
        Public NumberDefinition As ItemDefinition

        ''' <summary>
        ''' When set, replaces the seconds of both parsed times; for example 14:05:37 with
        ''' ForceSecond 0 becomes 14:05:00.
        ''' </summary>
        Public ForceSecond As Integer = Integer.MinValue
        ''' <summary>
        ''' Aplica las expresiones regulares a opartir de un correo
        ''' </summary>
        ''' <param name="txt"></param>
        Public Function Eval(ByVal txt As String) As SmsConfirmationData
            Dim exp As System.Text.RegularExpressions.Match
            Dim cols As System.Text.RegularExpressions.MatchCollection
            Dim res As SmsConfirmationData
            res = New SmsConfirmationData
            ' Stays NoConfirmation when RegExp does not match, which IsConfirmationSms reads as
            ' "try the next definition".
            res.ConfirmationType = ConfirmationTypes.NoConfirmation
            ' Once RegExp matches, Eval either returns fully read data or throws; any item whose
            ' Occurrence falls outside its match count drops through to the exception after the
            ' nested blocks.
            If RegExp.IsMatch(txt) Then
                res.ConfirmationType = Me.ConfirmationType 'Confirmación valida
                'Leer información
                cols = System.Text.RegularExpressions.Regex.Matches(txt, NumberDefinition.RegExpStr)
                ' Occurrence is 1-based: with three matches, Occurrence 2 takes cols(1), while 0
                ' or 4 skip the whole chain and end in the exception.
                If NumberDefinition.Occurrence >= 1 AndAlso NumberDefinition.Occurrence <= cols.Count Then
                    exp = cols(NumberDefinition.Occurrence - 1)
                    res.Number = exp.Value
                    'Fecha de envío
                    cols = System.Text.RegularExpressions.Regex.Matches(txt, SendedDateDefinition.RegExpStr)
                    If SendedDateDefinition.Occurrence >= 1 AndAlso SendedDateDefinition.Occurrence <= cols.Count Then
                        exp = cols(SendedDateDefinition.Occurrence - 1)
                        ' ParseExact uses the application culture and throws if the matched text
                        ' does not fit Format; .Date drops any time part so the separately parsed
                        ' time can be added.
                        res.Sended = Date.ParseExact(exp.Value, SendedDateDefinition.Format, My.Application.Culture.DateTimeFormat).Date
                        'Hora de envío
                        cols = System.Text.RegularExpressions.Regex.Matches(txt, SendedTimeDefinition.RegExpStr)
                        If SendedTimeDefinition.Occurrence >= 1 AndAlso SendedTimeDefinition.Occurrence <= cols.Count Then
                            exp = cols(SendedTimeDefinition.Occurrence - 1)
                            Dim r As TimeSpan
                            r = Date.ParseExact(exp.Value, SendedTimeDefinition.Format, My.Application.Culture.DateTimeFormat).TimeOfDay
                            If ForceSecond <> Integer.MinValue Then
                                'Por problemas de ajustes de tiempo los segundos se toman directamente de la hora de hora (no se pone seconds_format)
                                r = New TimeSpan(r.Hours, r.Minutes, ForceSecond)
                            End If
                            ' For example a date of 5 March plus a time of 10:20:00 gives 5 March
                            ' 10:20:00.
                            res.Sended = res.Sended.Add(r)

                            ' For delivering confirmations Delivered keeps the structure's default
                            ' value.
                            If Me.ConfirmationType = ConfirmationTypes.DeliveringConfirmation Then Return res

                            'Fecha de entrega
                            cols = System.Text.RegularExpressions.Regex.Matches(txt, DeliveredDateDefinition.RegExpStr)
                            If DeliveredDateDefinition.Occurrence >= 1 AndAlso DeliveredDateDefinition.Occurrence <= cols.Count Then
                                exp = cols(DeliveredDateDefinition.Occurrence - 1)
                                res.Delivered = Date.ParseExact(exp.Value, DeliveredDateDefinition.Format, My.Application.Culture.DateTimeFormat).Date
                                'Hora de envío
                                cols = System.Text.RegularExpressions.Regex.Matches(txt, DeliveredTimeDefinition.RegExpStr)
                                If DeliveredTimeDefinition.Occurrence >= 1 AndAlso DeliveredTimeDefinition.Occurrence <= cols.Count Then
                                    exp = cols(DeliveredTimeDefinition.Occurrence - 1)
                                    r = Date.ParseExact(exp.Value, DeliveredTimeDefinition.Format, My.Application.Culture.DateTimeFormat).TimeOfDay
                                    If ForceSecond <> Integer.MinValue Then
                                        'Por problemas de ajustes de tiempo los segundos se toman directamente deñ la hora de hora (no se pone seconds_format)
                                        r = New TimeSpan(r.Hours, r.Minutes, ForceSecond)
                                    End If
                                    res.Delivered = res.Delivered.Add(r)

                                    ' Reaching the throw below means ConfirmationType is neither
                                    ' confirmation value, i.e. a definition set to NoConfirmation
                                    ' whose RegExp matched.
                                    If Me.ConfirmationType = ConfirmationTypes.DeliverdConfirmation Then Return res

                                    Throw New ApplicationException("ConfirmationType no válido: " & Me.ConfirmationType.ToString)
                                End If
                            End If
                        End If
                    End If
                End If
                Throw New ApplicationException("Error interpretando valores en SmsConfirmationData")
            End If
            Return res
        End Function
    End Class

    ''' <summary>
    ''' Nothing until BeginCheck or SetSmsDefinitions assigns it; IsConfirmationSms iterates it for
    ''' every received SMS.
    ''' </summary>
    Private definitions As List(Of SmsConfirmationRegExp) = Nothing
    ''' <summary>
    ''' List order matters: the first definition whose Eval gives a confirmation type wins, and an
    ''' exception from any Eval stops the loop and propagates.
    ''' </summary>
    Public Function IsConfirmationSms(ByVal smsText As String, ByRef confirmationData As SmsConfirmationRegExp.SmsConfirmationData) As Boolean
        For Each s In definitions
            confirmationData = s.Eval(smsText)
            If confirmationData.ConfirmationType <> SmsConfirmationRegExp.ConfirmationTypes.NoConfirmation Then Return True
        Next
        ' Resets the ByRef result so callers never see the data left by the last failed Eval.
        confirmationData = New SmsConfirmationRegExp.SmsConfirmationData With {.ConfirmationType = SmsConfirmationRegExp.ConfirmationTypes.NoConfirmation}
        Return False
    End Function


    Private WithEvents modemManager As New SolmeRelModemManager()
    ''' <summary>
    ''' Kept only to build conBd in BeginCheck.
    ''' </summary>
    Private conStr As String = Nothing
    ''' <summary>
    ''' Created in BeginCheck but left closed; each notification opens and closes it.
    ''' </summary>
    Private conBd As SqlCeConnection = Nothing

    ''' <summary>
    ''' Used only by SendSms when completing nine-digit numbers.
    ''' </summary>
    Public CountryPrefixForSendedSms As String = "34"
    ''' <summary>
    ''' isError is True for failures and False for informational messages such as duplicates or
    ''' unmatched confirmations.
    ''' </summary>
    Public Event Debug(ByVal sender As SolmeRelControlManager, ByVal isError As Boolean, ByVal text As String)
    ''' <summary>
    ''' Raised only after the transaction commits, carrying the newly inserted row with its Id.
    ''' </summary>
    Public Event SmsNotification(ByVal sender As SolmeRelControlManager, ByVal sms As RegisterSms)
    ''' <summary>
    ''' Raised after SmsNotification with the sent row re-read after its status update, plus the
    ''' status it had before.
    ''' </summary>
    Public Event SmsSendStatusChanged(ByVal sender As SolmeRelControlManager, ByVal sms As RegisterSms, ByVal previousState As RegisterSms.SmsSendStatus)

    ''' <summary>
    ''' Inicia el puerto de comunicaciones y comprobar si hay nuevos mensajes en la cola (si los hay los lee).
    ''' El programa quedará a la espera de que llegue un nuevo SMS
    ''' </summary>
    ''' <param name="connectionString">Cadena de conexión a la base de datos</param>
    ''' <param name="smsDefinitions">Lista de interfaces con las definiciones para la interpretación de correos de confirmación</param>
    ''' <param name="portName">Nombre del puerto donde está conectado el módem</param>
    ''' <param name="baudRate">Velocidad de transmisión del puerto (115200 por defecto)</param>
    Public Function BeginCheck(ByVal connectionString As String, ByVal smsDefinitions As List(Of SmsConfirmationRegExp), _
                               ByVal portName As String, Optional ByVal baudRate As Integer = 115200) As Boolean
        conStr = connectionString
        definitions = smsDefinitions
        Try
            ' Stops any running check before the modem is restarted with the new port settings.
            EndCheck()
            If smsDefinitions Is Nothing Then Throw New ArgumentNullException
            definitions = smsDefinitions
            ' Creating the connection before starting the modem means it exists when the first
            ' notification arrives.
            conBd = New SqlCeConnection(conStr)
            ' Started last; if it throws, the Catch stops the modem and closes, disposes and
            ' clears conBd, so IsChecking reports False.
            modemManager.BeginCheck(portName, baudRate)
            Return True
        Catch ex As Exception
            modemManager.EndCheck()
            If conBd IsNot Nothing Then conBd.Close() : conBd.Dispose() : conBd = Nothing
            RaiseEvent Debug(Me, True, "Error iniciando la comprobación: " & ex.Message)
        End Try
        ' Failures are reported through Debug and the False result, not rethrown.
        Return False
    End Function

    ''' <summary>
    ''' Finaliza la comprobación del puerto de comunicación
    ''' </summary>
    Public Sub EndCheck()
        ' Only the modem is stopped; conBd is kept, so IsChecking follows the modem state after
        ' this.
        modemManager.EndCheck()
    End Sub

    ''' <summary>
    ''' Comprueba si hay una comprobación en curso (es decir que "BeginCheck" se haya satisfactoriamente y no se haya hecho llamado a "EndCkeck")
    ''' </summary>
    Public ReadOnly Property IsChecking() As Boolean
        Get
            ' True only when BeginCheck created the connection and the modem manager reports it is
            ' checking.
            If conBd Is Nothing Then Return False
            If modemManager.IsChecking = False Then Return False
            Return True
        End Get
    End Property

    Public Sub SetSmsDefinitions(ByVal definitions As List(Of SmsConfirmationRegExp))
        ' Takes effect from the next received SMS without restarting the check.
        Me.definitions = definitions
    End Sub

    Private Sub ModemManager_SmsNotification(ByVal sender As SolmeRelModemManager, ByVal type As SolmeRelModemManager.SmsNotificationTypes, ByVal sms As SolmeRelModemManager.ModemSms, ByRef delete As Boolean) Handles modemManager.SmsNotification
        Dim trans As SqlCeTransaction = Nothing
        ' Opened outside the Try, so a failure here propagates without the Finally; it requires a
        ' successful BeginCheck for conBd to exist.
        conBd.Open()
        Try
            ' One transaction covers lookup, insert, status update and re-read, so a failure
            ' leaves the sent row and the new row unchanged together.
            trans = conBd.BeginTransaction
            Dim register As New RegisterSms(sms)
            Dim previousRegister As RegisterSms = Nothing
            Dim previousState As RegisterSms.SmsSendStatus = RegisterSms.SmsSendStatus.Unknow

            Dim queryTxt As String = Nothing, com As SqlCeCommand = Nothing
            Dim destNumber As String = Nothing
            ' Only SmsSended and SmsReceived set a type; any other notification type is stored
            ' with type 0.
            Select Case type
                Case SolmeRelModemManager.SmsNotificationTypes.SmsSended : register.RegisterType = RegisterSms.SmsRegisterTypes.Sended
                Case SolmeRelModemManager.SmsNotificationTypes.SmsReceived
                    ' ***************************************************************************
                    ' Si es una confirmación necesario que el  SMS esté declarado
                    ' en el programa ya que no se sabría como interpretar las fechas
                    ' ***************************************************************************
                    Dim confirmationData As New SmsConfirmationRegExp.SmsConfirmationData
                    If IsConfirmationSms(register.Text, confirmationData) Then
                        Select Case confirmationData.ConfirmationType
                            Case SmsConfirmationRegExp.ConfirmationTypes.DeliveringConfirmation : register.RegisterType = RegisterSms.SmsRegisterTypes.DeliveringConfirmation
                            Case SmsConfirmationRegExp.ConfirmationTypes.DeliverdConfirmation : register.RegisterType = RegisterSms.SmsRegisterTypes.DeliveredConfirmation
                            Case Else
                                Throw New ApplicationException("Tipo de confirmación no esperada: " & confirmationData.ConfirmationType.ToString)
                        End Select
                        ' The number parsed from the confirmation text identifies the original
                        ' sent message, not the sender of the confirmation.
                        destNumber = confirmationData.Number
                    Else
                        register.RegisterType = RegisterSms.SmsRegisterTypes.Received
                    End If
            End Select

            ' ***************************************************************************
            ' Si es una confirmación buscar a que sms original correponde la confirmación
            ' ***************************************************************************
            If register.RegisterType = RegisterSms.SmsRegisterTypes.DeliveringConfirmation OrElse register.RegisterType = RegisterSms.SmsRegisterTypes.DeliveredConfirmation Then
                'Formatear número (quitar el prefijo "+")
                If destNumber.StartsWith("+") Then destNumber = destNumber.Substring(1)
                'Buscar mensaje
                queryTxt = "SELECT Id, TimeStamp, SendStatus FROM Sms WHERE Type=@Type AND Number=@Number AND "
                ' A delivering confirmation only matches sent rows with no status yet; a delivered
                ' one matches NULL or Delivering, so it can follow a delivering confirmation or
                ' arrive alone.
                If register.RegisterType = RegisterSms.SmsRegisterTypes.DeliveringConfirmation Then
                    queryTxt &= "SendStatus IS Null"
                Else
                    queryTxt &= "(SendStatus IS Null OR SendStatus=@SendStatus)"
                End If
                ' Oldest first: with rows 10 and 12 both pending for the same number,
                ' selectReferenceId takes 10.
                queryTxt &= " ORDER BY ID"
                com = New SqlCeCommand(queryTxt, conBd, trans)
                com.Parameters.Add("@Type", CByte(RegisterSms.SmsRegisterTypes.Sended))
                com.Parameters.Add("@Number", destNumber)
                ' Always added, but referenced only by the delivered query text.
                com.Parameters.Add("@SendStatus", CByte(RegisterSms.SmsSendStatus.Delivering)) 'Solo para el estado final (confirmado)
                Dim result As SqlCeResultSet = com.ExecuteResultSet(ResultSetOptions.Insensitive)
                com.Dispose()
                selectReferenceId(result, register, previousState)
            End If
            'Grabar nuevo SMS
            register.Inserted = Now
            ' Every new row starts with a NULL SendStatus; only the later UPDATE sets a status,
            ' and only on the sent row a confirmation points to.
            queryTxt = "INSERT INTO Sms (Type, Number, Text, Inserted, TimeStamp, ReferenceId, SendStatus) VALUES (@Type, @Number, @Text, @Inserted, @TimeStamp, @ReferenceId, NULL)"
            com = New SqlCeCommand(queryTxt, conBd, trans)
            com.Parameters.Add("@Type", CByte(register.RegisterType))
            com.Parameters.Add("@Number", register.Number)
            If register.Text Is Nothing Then register.Text = String.Empty     'La base de datos no soporta nulls en el campo text
            com.Parameters.Add("@Text", register.Text)
            com.Parameters.Add("@Inserted", register.Inserted)
            com.Parameters.Add("@TimeStamp", register.TimeStamp)
            ' MinValue means no sent row was found or the SMS is not a confirmation, so
            ' ReferenceId is stored as NULL.
            com.Parameters.Add("@ReferenceId", IIf(register.ReferenceId = Integer.MinValue, DBNull.Value, register.ReferenceId))
            Try
                ' Anything but exactly one affected row is treated as a failure and rolls back the
                ' transaction.
                If com.ExecuteNonQuery <> 1 Then Throw New ApplicationException("ExecuteNonQuery <> 1")
                ' The same command and transaction are reused so @@IDENTITY returns the identity
                ' just generated on this connection.
                com.CommandText = "SELECT  @@IDENTITY"
                Dim id As Object = com.ExecuteScalar()
                com.Dispose()
                ' The scalar is unboxed as Decimal and narrowed to Integer.
                register.Id = CInt(DirectCast(id, Decimal))
                ' Links both ways: with sent row 10 and a delivering confirmation inserted as 15,
                ' row 10 gets SendStatus 1 and ReferenceId 15; a later delivered confirmation 18
                ' moves it to status 2 and ReferenceId 18.
                If register.ReferenceId <> Integer.MinValue Then
                    'Desmarcar registro anterior 
                    com = New SqlCeCommand("UPDATE Sms SET SendStatus=@SendStatus,ReferenceId=@ReferenceId WHERE Id=@Id", conBd, trans)
                    Select Case register.RegisterType
                        Case RegisterSms.SmsRegisterTypes.DeliveringConfirmation : register.SendStatus = RegisterSms.SmsSendStatus.Delivering
                        Case RegisterSms.SmsRegisterTypes.DeliveredConfirmation : register.SendStatus = RegisterSms.SmsSendStatus.Delivered
                        ' Only confirmations reach here, because ReferenceId is set only in the
                        ' confirmation lookup.
                        Case Else : Throw New ApplicationException
                    End Select
                    com.Parameters.Add("@SendStatus", CByte(register.SendStatus))
                    com.Parameters.Add("@ReferenceId", register.Id)
                    com.Parameters.Add("@Id", register.ReferenceId)
                    If com.ExecuteNonQuery <> 1 Then Throw New ApplicationException("Error marcando registro (ReferenceId)")
                    'Leer información para el evento
                    com.Dispose()
                    ' Re-reading the whole row gives the event the values actually stored,
                    ' including the new status and ReferenceId.
                    com = New SqlCeCommand("SELECT Id, Type, Number, Text, Inserted, TimeStamp, ReferenceId, SendStatus FROM Sms WHERE ID=@Id", conBd, trans)
                    com.Parameters.Add("@Id", register.ReferenceId)
                    Dim res As SqlCeDataReader = com.ExecuteReader()
                    If res.Read = False Then Throw New ApplicationException("Error consultando registro recién modificado")
                    previousRegister = New RegisterSms
                    previousRegister.Id = res.GetInt32(0)
                    previousRegister.RegisterType = CType(res.GetByte(1), RegisterSms.SmsRegisterTypes)
                    previousRegister.Number = res.GetString(2)
                    previousRegister.Text = res.GetString(3)
                    previousRegister.Inserted = res.GetDateTime(4)
                    previousRegister.TimeStamp = res.GetDateTime(5)
                    previousRegister.ReferenceId = res.GetInt32(6)
                    previousRegister.SendStatus = CType(res.GetByte(7), RegisterSms.SmsSendStatus)
                    res.Close()
                    com.Dispose()
                End If
                ' Set before the commit; if the commit fails, the outer Catch turns it back to
                ' False.
                delete = True
            Catch ex As SqlCeException
                ' A duplicate leaves through Exit Sub: the Finally rolls back the uncommitted
                ' transaction, no events are raised and delete stays True.
                If ex.NativeError = SSCE_M_KEYDUPLICATE Then
                    RaiseEvent Debug(Me, False, "SMS Duplicado")
                    delete = True 'Correo ya existente
                    Exit Sub
                Else
                    Throw
                End If
            End Try

            ' Clearing trans after the commit keeps the Finally from rolling it back.
            trans.Commit()
            trans.Dispose()
            trans = Nothing

            ' An exception from an event handler reaches the outer Catch after the commit, so the
            ' data stays stored although delete becomes False.
            RaiseEvent SmsNotification(Me, register)
            If previousRegister IsNot Nothing Then
                RaiseEvent SmsSendStatusChanged(Me, previousRegister, previousState)
            End If
        Catch ex As Exception
            ' The exception is rethrown to the modem manager after Debug reports it.
            delete = False
            RaiseEvent Debug(Me, True, "Excepción procesando SMS: " & ex.Message)
            Throw
            'No se borr el SMS para reintentar la su recuperación
        Finally
            ' Rolls back only when the commit was not reached.
            If trans IsNot Nothing Then trans.Rollback() : trans.Dispose()
            ' Runs on every path after the Open, including the duplicate Exit Sub.
            conBd.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only the first row is used; when none exists, the confirmation is stored without
    ''' ReferenceId, no status is updated and SmsSendStatusChanged is not raised.
    ''' </summary>
    Private Sub selectReferenceId(ByVal res As SqlCeResultSet, ByVal extSms As RegisterSms, ByRef previousState As RegisterSms.SmsSendStatus)
        extSms.ReferenceId = Integer.MinValue 'No hay referencia antes del read
        previousState = RegisterSms.SmsSendStatus.Unknow
        If res.Read Then
            extSms.ReferenceId = res.GetInt32(0)
            If res.IsDBNull(2) Then
                previousState = RegisterSms.SmsSendStatus.Unknow
            Else
                ' A NULL status stays Unknow; otherwise the byte maps to SmsSendStatus, giving the
                ' state before this confirmation.
                previousState = CType(res.GetByte(2), RegisterSms.SmsSendStatus)
            End If
        Else
            RaiseEvent Debug(Me, False, "No encotrado SMS correspondiente a una confirmación")
        End If
        ' Closed here because the caller only keeps the chosen Id and state.
        res.Close()
    End Sub


    ''' <summary>
    ''' Envia un LEA a un receptor
    ''' </summary>
    ''' <param name="tlf">Telefono destino</param>
    ''' <param name="text">Texto del sms</param>
    ''' <param name="confirmationRequest">Indica si se desea solicitar comprobante de entrega</param>
    ''' <param name="lockTimeout">Tiempo máximo que tiene que esperar el comando hasta que el puerto quede libre e inicie el envío</param>
    Public Function SendSms(ByVal tlf As String, ByVal text As String, ByVal confirmationRequest As Boolean, Optional ByVal lockTimeout As Integer = 3000) As Boolean
        ' "600000000" with prefix "34" becomes "+34600000000"; numbers with "+", other lengths, or
        ' nine digits already starting with the prefix are sent unchanged.
        If tlf.StartsWith("+") = False AndAlso tlf.Length = 9 AndAlso tlf.StartsWith(CountryPrefixForSendedSms) = False Then tlf = "+" & CountryPrefixForSendedSms & tlf
        Dim res As SolmeRelModemManager.BasicModemResponse = modemManager.SendSms(tlf, text, confirmationRequest, lockTimeout)

        ' Reports only the modem's last response; delivery status arrives later as confirmation
        ' SMS handled by the notification handler.
        Return res.LastRespIsOk
    End Function
#End Region

End Class
