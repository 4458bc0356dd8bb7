Imports SolmeRel
Imports Xunit
Imports Confirmation = SolmeRel.SolmeRelControlManager.SmsConfirmationRegExp
Imports RegisterSms = SolmeRel.SolmeRelControlManager.RegisterSms

''' <summary>
''' Los trabajos de SolmeRelControlManager contra el módem de pruebas, como los une un programa
''' </summary>
<Collection("Modem")>
Public Class ControlManagerTests
    Implements IDisposable

    Private Const TimeStamp As String = "26/12/14,10:15:30+04"

    Private ReadOnly modem As New StandInModem()
    Private WithEvents manager As New SolmeRelControlManager()
    ''' <summary>
    ''' The events fill concurrent queues, which the test polls through StandInModem.WaitFor while
    ''' entries are being added.
    ''' </summary>
    Private ReadOnly notified As New Concurrent.ConcurrentQueue(Of RegisterSms)
    Private ReadOnly changes As New Concurrent.ConcurrentQueue(Of KeyValuePair(Of RegisterSms, RegisterSms.SmsSendStatus))
    Private ReadOnly debugs As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly logs As New Concurrent.ConcurrentQueue(Of String)

    Private Sub manager_SmsNotification(sender As SolmeRelControlManager, sms As RegisterSms) Handles manager.SmsNotification
        notified.Enqueue(sms)
    End Sub

    Private Sub manager_SmsSendStatusChanged(sender As SolmeRelControlManager, sms As RegisterSms, previousState As RegisterSms.SmsSendStatus) Handles manager.SmsSendStatusChanged
        changes.Enqueue(New KeyValuePair(Of RegisterSms, RegisterSms.SmsSendStatus)(sms, previousState))
    End Sub

    Private Sub manager_Debug(sender As SolmeRelControlManager, isError As Boolean, text As String) Handles manager.Debug
        debugs.Enqueue(text)
    End Sub

    ''' <summary>
    ''' The log handler is attached before the modem starts and before BeginCheck, so the "Leídos "
    ''' line that waitListRead looks for cannot be missed. Each type passed in becomes one
    ''' definition, in the order given.
    ''' </summary>
    Private Function begin(ParamArray types As Confirmation.ConfirmationTypes()) As Boolean
        AddHandler manager.SmsModemManager.CommnunicationLog, Sub(s, t, text) logs.Enqueue(text)
        modem.Start()
        Return manager.BeginCheck(modem.ConnectionString, types.Select(AddressOf ConfirmationTests.Definition).ToList(), modem.PortName)
    End Function

    ''' <summary>
    ''' Espera a que el gestor haya leído la lista del módem tras configurarlo
    ''' </summary>
    Private Sub waitListRead()
        ' This separates the first list read from what follows, so an SMS dropped afterwards is
        ' known to arrive while checking rather than be picked up by that first read.
        StandInModem.WaitFor(Function() logs.Any(Function(l) l.StartsWith("Leídos ")))
    End Sub

    ''' <summary>
    ''' Asks the modem directly what it still stores, without going through the manager's database.
    ''' </summary>
    Private Function modemList() As List(Of SolmeRelModemManager.ModemSms)
        Return manager.SmsModemManager.SendAtCmd("AT+CMGL=""ALL""", True).DecodifyCmglResponse()
    End Function

    <Fact>
    Public Sub BeginCheckStoresTheSmsWaitingInTheModem()
        ' Dropped before the start, so the manager's first list read finds it.
        modem.Drop("+34611111111", TimeStamp, "Hola")

        Assert.True(begin(Confirmation.ConfirmationTypes.DeliverdConfirmation))
        Assert.True(manager.IsChecking)

        StandInModem.WaitFor(Function() notified.Count = 1)
        Dim row = modem.Rows().Single()
        Assert.Equal(CLng(RegisterSms.SmsRegisterTypes.Received), row.Type)
        ' The stored and notified numbers lose the leading "+".
        Assert.Equal("34611111111", row.Number)
        Assert.Equal("Hola", row.Text)
        Assert.Equal("34611111111", notified.Single().Number)
        ' Once the SMS is stored in the database, it has been deleted from the modem.
        Assert.Empty(modemList())
    End Sub

    <Fact>
    Public Sub AnSmsArrivingWhileCheckingIsStored()
        Assert.True(begin(Confirmation.ConfirmationTypes.DeliverdConfirmation))
        waitListRead()

        modem.Drop("+34611111111", TimeStamp, "¿Llegas?")

        StandInModem.WaitFor(Function() notified.Count = 1)
        Assert.Equal("¿Llegas?", notified.Single().Text)
        Assert.Equal(CLng(RegisterSms.SmsRegisterTypes.Received), modem.Rows().Single().Type)
    End Sub

    <Fact>
    Public Sub SendSmsIsStoredAndLinkedToItsDeliveryReport()
        Assert.True(begin(Confirmation.ConfirmationTypes.DeliverdConfirmation))
        waitListRead()

        Assert.True(manager.SendSms("612345678", "Hola", True))

        StandInModem.WaitFor(Function() changes.Count = 1)
        Dim rows = modem.Rows()
        Assert.Equal(2, rows.Count)
        Dim sended = rows(0), report = rows(1)
        Assert.Equal(CLng(RegisterSms.SmsRegisterTypes.Sended), sended.Type)
        ' The number given as 612345678 is stored as 34612345678.
        Assert.Equal("34612345678", sended.Number)
        Assert.Equal("Hola", sended.Text)
        Assert.Equal(CLng(RegisterSms.SmsRegisterTypes.DeliveredConfirmation), report.Type)
        ' The report row and the sent row point at each other through ReferenceId.
        Assert.Equal(sended.Id, report.ReferenceId)
        Assert.Equal(report.Id, sended.ReferenceId)
        Assert.Equal(CLng(RegisterSms.SmsSendStatus.Delivered), sended.SendStatus)

        Dim change = changes.Single()
        Assert.Equal(sended.Id, change.Key.Id)
        Assert.Equal(RegisterSms.SmsSendStatus.Delivered, change.Key.SendStatus)
        ' The only status change goes straight from Unknow to Delivered.
        Assert.Equal(RegisterSms.SmsSendStatus.Unknow, change.Value)
    End Sub

    <Fact>
    Public Sub APendingReportThenTheDeliveredOne()
        Assert.True(begin(Confirmation.ConfirmationTypes.DeliveringConfirmation, Confirmation.ConfirmationTypes.DeliverdConfirmation))
        waitListRead()
        Assert.True(manager.SendSms("612345678", "Hola", False))

        modem.Drop("+34600000000", TimeStamp, "Su mensaje para +34612345678 enviado el 14/12 a las 10:15 está pendiente de entrega")
        StandInModem.WaitFor(Function() changes.Count = 1)
        ' Row 0 is the sent SMS, row 1 the pending report and row 2 the delivered report.
        Assert.Equal(CLng(RegisterSms.SmsSendStatus.Delivering), modem.Rows()(0).SendStatus)

        modem.Drop("+34600000000", TimeStamp, "Su mensaje para +34612345678 enviado el 14/12 a las 10:15 ha sido entregado el 14/12 a las 10:16")
        StandInModem.WaitFor(Function() changes.Count = 2)
        Dim rows = modem.Rows()
        Assert.Equal(CLng(RegisterSms.SmsSendStatus.Delivered), rows(0).SendStatus)
        Assert.Equal(rows(2).Id, rows(0).ReferenceId)
        ' The second change's previous state is Delivering, so the pending report was applied
        ' first.
        Assert.Equal(RegisterSms.SmsSendStatus.Delivering, changes.Last().Value)
    End Sub

    <Fact>
    Public Sub TheSameSmsTwiceIsStoredOnce()
        modem.Drop("+34611111111", TimeStamp, "Hola")
        modem.Drop("+34611111111", TimeStamp, "Hola")

        Assert.True(begin(Confirmation.ConfirmationTypes.DeliverdConfirmation))

        StandInModem.WaitFor(Function() debugs.Contains("SMS Duplicado"))
        Assert.Single(modem.Rows())
        Assert.Single(notified)
        ' The duplicate is still removed from the modem.
        Assert.Empty(modemList())
    End Sub

    <Fact>
    Public Sub EndCheckStopsAndAFailedStartIsNotChecking()
        Assert.True(begin(Confirmation.ConfirmationTypes.DeliverdConfirmation))
        manager.EndCheck()
        Assert.False(manager.IsChecking)

        ' An empty definition list and a port that does not exist: BeginCheck returns False,
        ' reports the failure through Debug and leaves IsChecking False.
        Assert.False(manager.BeginCheck(modem.ConnectionString, New List(Of Confirmation), modem.PortName & "-no"))
        Assert.False(manager.IsChecking)
        Assert.Contains(debugs, Function(d) d.StartsWith("Error iniciando la comprobación"))
    End Sub

    ''' <summary>
    ''' Runs after every test, including those that have already called EndCheck or whose start
    ''' failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        manager.EndCheck()
        modem.Dispose()
    End Sub
End Class
