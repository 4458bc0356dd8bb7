' Ejemplo: la parte de un programa que usa SolmeRel, y nada más.
' Argumentos: puerto, fichero de base de datos [, número, texto]
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Threading
Imports SolmeRel
Imports Confirmation = SolmeRel.SolmeRelControlManager.SmsConfirmationRegExp

Module Example

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below attach Debug, SmsNotification and
    ''' SmsSendStatusChanged. Handles cannot reach an event of a property, so the inner modem
    ''' manager's log is wired up in Main instead.
    ''' </summary>
    Private WithEvents manager As New SolmeRelControlManager()
    ' El módem está listo cuando se ha leído su lista de SMS por primera vez
    Private ReadOnly ready As New ManualResetEvent(False)

    Sub Main(args As String())
        ' args(1) names the database file. Sms.sql, read from the executable's folder, lays out
        ' the schema only when that file is missing, so an existing database is left untouched.
        Dim connectionString = "Data Source=" & args(1)
        If Not File.Exists(args(1)) Then
            Using con As New SqlCeConnection(connectionString)
                con.Open()
                Using com As New SqlCeCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Sms.sql")), con)
                    com.ExecuteNonQuery()
                End Using
            End Using
        End If

        ' This is attached before BeginCheck, so the log line that sets ready cannot be raised
        ' before anyone is listening.
        AddHandler manager.SmsModemManager.CommnunicationLog, AddressOf modem_CommnunicationLog

        ' Informe de entrega: "Su mensaje para <número> enviado el dd/MM a las HH:mm ha sido entregado el dd/MM a las HH:mm"
        Dim delivered As New Confirmation With {
            .ConfirmationType = Confirmation.ConfirmationTypes.DeliverdConfirmation,
            .RegExp = New Text.RegularExpressions.Regex("^Su mensaje para \S+ enviado el .* ha sido entregado el "),
            .NumberDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\+?\d{9,}", .Occurrence = 1},
            .SendedDateDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d/\d\d", .Occurrence = 1, .Format = "dd/MM"},
            .SendedTimeDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d:\d\d", .Occurrence = 1, .Format = "HH:mm"},
            .DeliveredDateDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d/\d\d", .Occurrence = 2, .Format = "dd/MM"},
            .DeliveredTimeDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d:\d\d", .Occurrence = 2, .Format = "HH:mm"}}

        ' args(0) is the port. The single definition takes the first dd/MM and HH:mm in a report
        ' as the sending time and the second pair as the delivery time: "... el 14/12 a las 10:15
        ' ha sido entregado el 15/12 a las 09:05" gives sent 14/12 10:15 and delivered 15/12
        ' 09:05.
        Console.WriteLine("BeginCheck: {0}", manager.BeginCheck(connectionString, New List(Of Confirmation) From {delivered}, args(0)))

        ' An SMS is sent only when both a number and a text are given. The result of WaitOne is
        ' ignored, so after 10 seconds the SMS goes out even if the list has not been read.
        If args.Length >= 4 Then
            ready.WaitOne(10000)
            Console.WriteLine("SendSms: {0}", manager.SendSms(args(2), args(3), True))
        End If

        Console.WriteLine("Pulse Intro para terminar")
        Console.ReadLine()
        manager.EndCheck()
    End Sub

    Private Sub modem_CommnunicationLog(sender As SolmeRelModemManager, type As SolmeRelModemManager.CommunicationLogTypes, text As String)
        Console.WriteLine("  [{0}] {1}", type, text)
        ' Any line starting with "Leídos " sets the event. Setting an event that is already set
        ' changes nothing, so later list reads have no effect.
        If text.StartsWith("Leídos ") Then ready.Set()
    End Sub

    Private Sub manager_Debug(sender As SolmeRelControlManager, isError As Boolean, text As String) Handles manager.Debug
        Console.WriteLine("Debug{0}: {1}", If(isError, " (error)", ""), text)
    End Sub

    Private Sub manager_SmsNotification(sender As SolmeRelControlManager, sms As SolmeRelControlManager.RegisterSms) Handles manager.SmsNotification
        Console.WriteLine("SmsNotification: {0}", sms)
    End Sub

    Private Sub manager_SmsSendStatusChanged(sender As SolmeRelControlManager, sms As SolmeRelControlManager.RegisterSms,
                                             previousState As SolmeRelControlManager.RegisterSms.SmsSendStatus) Handles manager.SmsSendStatusChanged
        Console.WriteLine("SmsSendStatusChanged: {0} (antes {1})", sms, previousState)
    End Sub

End Module
