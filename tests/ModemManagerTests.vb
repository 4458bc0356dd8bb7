Imports SolmeRel
Imports Xunit
Imports ModemSms = SolmeRel.SolmeRelModemManager.ModemSms

''' <summary>
''' SolmeRelModemManager solo, contra el módem de pruebas
''' </summary>
<Collection("Modem")>
Public Class ModemManagerTests
    Implements IDisposable

    Private ReadOnly modem As New StandInModem()
    Private WithEvents manager As New SolmeRelModemManager()
    Private ReadOnly received As New Concurrent.ConcurrentQueue(Of ModemSms)
    Private ReadOnly sended As New Concurrent.ConcurrentQueue(Of ModemSms)
    Private ReadOnly logs As New Concurrent.ConcurrentQueue(Of KeyValuePair(Of SolmeRelModemManager.CommunicationLogTypes, String))

    ''' <summary>
    ''' For a received SMS, the ByRef flag decides whether the manager deletes it from the modem.
    ''' Sent SMS are only recorded.
    ''' </summary>
    Private Sub manager_SmsNotification(sender As SolmeRelModemManager, type As SolmeRelModemManager.SmsNotificationTypes, sms As ModemSms, ByRef deleteReceivedSms As Boolean) Handles manager.SmsNotification
        If type = SolmeRelModemManager.SmsNotificationTypes.SmsSended Then
            sended.Enqueue(sms)
        Else
            ' Sólo se borra el que dice "borrar"
            deleteReceivedSms = (sms.Text = "borrar")
            received.Enqueue(sms)
        End If
    End Sub

    Private Sub manager_CommnunicationLog(sender As SolmeRelModemManager, type As SolmeRelModemManager.CommunicationLogTypes, text As String) Handles manager.CommnunicationLog
        logs.Enqueue(New KeyValuePair(Of SolmeRelModemManager.CommunicationLogTypes, String)(type, text))
    End Sub

    ''' <summary>
    ''' Two SMS are waiting before the start. The wait ends once both have been notified, so each
    ''' test begins after the first list has been handled.
    ''' </summary>
    Private Sub begin()
        modem.Drop("+34611111111", "26/12/14,10:15:30+04", "borrar")
        modem.Drop("+34622222222", "26/12/14,10:16:00+04", "guardar")
        modem.Start()
        manager.BeginCheck(modem.PortName)
        StandInModem.WaitFor(Function() received.Count = 2)
    End Sub

    <Fact>
    Public Sub ChecksNotifiesDeletesWhatTheListenerSaysAndSends()
        begin()
        Assert.True(manager.IsChecking)
        ' ATE0 appears in the log of lines sent to the modem once checking starts.
        Assert.Contains(New KeyValuePair(Of SolmeRelModemManager.CommunicationLogTypes, String)(SolmeRelModemManager.CommunicationLogTypes.ToModem, "ATE0"), logs)
        Assert.Equal("+34611111111", received.First().Number)

        ' The sent notification is checked as soon as SendSms returns, with no wait.
        Dim res = manager.SendSms("+34612345678", "Hola", False)
        Assert.True(res.LastRespIsOk)
        Assert.Equal("+34612345678", sended.Single().Number)
        Assert.Equal(ModemSms.SmsModemStatus.DirectlySended, sended.Single().ModemStatus)

        manager.EndCheck()
        Assert.False(manager.IsChecking)
        ' EndCheck also closes the port.
        Assert.False(manager.Port.IsOpen)
    End Sub

    <Fact>
    Public Sub SendAtCmdListsWhatTheModemKeeps()
        begin()

        ' Only "guardar" remains, because the handler asked for "borrar" to be deleted. It is REC
        ' READ because the manager's own first list has already read it.
        Dim list = manager.SendAtCmd("AT+CMGL=""ALL""", True).DecodifyCmglResponse()

        Dim sms = list.Single()
        Assert.Equal("+34622222222", sms.Number)
        Assert.Equal("guardar", sms.Text)
        Assert.Equal(ModemSms.SmsModemStatus.RecRead, sms.ModemStatus)
        Assert.Equal(New Date(2026, 12, 14, 10, 16, 0), sms.TimeStamp)
    End Sub

    <Fact>
    Public Sub SendSmsWritesNoTextWithoutThePrompt()
        ' The port is opened by hand without BeginCheck. In this mode the test expects no answer
        ' from the modem and reads what was written from modem.Line.
        modem.StartSilent()
        manager.Port.PortName = modem.PortName
        manager.Port.Open()

        Dim res = manager.SendSms("+34612345678", "Hola", False)

        Assert.Equal(SolmeRelModemManager.BasicModemResponse.ErrorTypes.NotResponding, res.ErrType)
        ' Without the "> " prompt, SendSms stops after the AT+CMGS command and never writes the
        ' text.
        Dim line = IO.File.ReadAllText(modem.Line)
        Assert.Contains("AT+CMGS=""+34612345678""", line)
        Assert.DoesNotContain("Hola", line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        manager.EndCheck()
        modem.Dispose()
    End Sub
End Class
