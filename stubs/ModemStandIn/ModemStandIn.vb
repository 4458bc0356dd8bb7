' Stand-in de un módem GSM en modo texto, para trabajar sin módem. Habla por su entrada y salida
' estándar los comandos AT que envía SolmeRelModemManager; socat lo une a un pseudo-terminal:
'   socat pty,raw,echo=0,link=<puerto> EXEC:"dotnet ModemStandIn.dll <carpeta>"
' Cada fichero de <carpeta> es un SMS entrante: 1ª línea el remitente, 2ª la hora del centro de
' servicio (yy/MM/dd,hh:mm:ss+zz), el resto el texto. Se guarda, se anuncia con +CMTI y se borra.
' Un SMS enviado con "*N#" delante recibe un segundo después el informe de entrega de la red.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module ModemStandIn

    ' Número de la red que envía los informes de entrega
    Private Const NetworkNumber As String = "+34600000000"

    Private Class StoredSms
        Public Status As String = "REC UNREAD"
        Public Sender As String
        Public TimeStamp As String
        Public Text As String
    End Class

    Private ReadOnly storage As New SortedDictionary(Of Integer, StoredSms)
    Private ReadOnly announcements As New Queue(Of Integer)
    Private ReadOnly reports As New List(Of KeyValuePair(Of DateTime, String))
    Private ReadOnly output As Stream = Console.OpenStandardOutput()
    Private ReadOnly lck As New Object()

    Private echo As Boolean = True
    Private ReadOnly line As New StringBuilder()
    ' Número del AT+CMGS en curso: hasta Ctrl-Z todo es texto del SMS
    Private smsNumber As String = Nothing
    Private lastByte As DateTime = DateTime.MinValue
    Private nextIndex As Integer = 1
    Private nextReference As Integer = 1

    Sub Main(args As String())
        Dim watcher As New Thread(Sub() watch(args(0))) With {.IsBackground = True}
        watcher.Start()

        Dim input = Console.OpenStandardInput()
        Do
            Dim b = input.ReadByte()
            If b < 0 Then Exit Do
            SyncLock lck
                received(CByte(b))
            End SyncLock
        Loop
    End Sub

    Private Sub write(text As String)
        Dim bytes = Encoding.Latin1.GetBytes(text)
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub

    Private Sub received(b As Byte)
        lastByte = Now
        If echo Then write(ChrW(b))

        If smsNumber IsNot Nothing Then
            If b = &H1A Then
                sendSms(smsNumber, line.ToString())
                smsNumber = Nothing
                line.Clear()
            Else
                line.Append(ChrW(b))
            End If
        ElseIf b = 13 Then
            ' Una línea vacía (como el fin de línea tras Ctrl-Z) no es un comando
            Dim cmd = line.ToString()
            line.Clear()
            If cmd <> String.Empty Then command(cmd)
        ElseIf b <> 10 Then
            line.Append(ChrW(b))
        End If
    End Sub

    Private Sub command(cmd As String)
        Dim m = Regex.Match(cmd, "^AT\+CMGS=""([^""]*)""(,\d*)?$")
        Dim index As Integer

        If cmd = "ATE0" Then
            echo = False
            write(vbCrLf & "OK" & vbCrLf)
        ElseIf cmd.StartsWith("AT+CNMI=") OrElse cmd = "AT+CSDH=1" Then
            write(vbCrLf & "OK" & vbCrLf)
        ElseIf cmd = "AT+CMGL=""ALL""" Then
            Dim sb As New StringBuilder(vbCrLf)
            For Each kv In storage
                sb.AppendFormat("+CMGL: {0},""{1}"",""{2}"",,""{3}"",145,{4}{5}{6}{5}",
                                kv.Key, kv.Value.Status, kv.Value.Sender, kv.Value.TimeStamp, kv.Value.Text.Length, vbCrLf, kv.Value.Text)
                kv.Value.Status = "REC READ"
            Next
            write(sb.ToString() & vbCrLf & "OK" & vbCrLf)
        ElseIf cmd.StartsWith("AT+CMGD=") Then
            If Integer.TryParse(cmd.Substring(8), index) AndAlso storage.Remove(index) Then
                write(vbCrLf & "OK" & vbCrLf)
            Else
                write(vbCrLf & "+CMS ERROR: 321" & vbCrLf)
            End If
        ElseIf m.Success Then
            smsNumber = m.Groups(1).Value
            write(vbCrLf & "> ")
        Else
            write(vbCrLf & "ERROR" & vbCrLf)
        End If
    End Sub

    Private Sub sendSms(number As String, text As String)
        write(String.Format("{0}+CMGS: {1}{0}{0}OK{0}", vbCrLf, nextReference))
        nextReference += 1

        If text.StartsWith("*N#") Then
            Dim sended = Now
            Dim delivered = sended.AddSeconds(1)
            reports.Add(New KeyValuePair(Of DateTime, String)(delivered,
                String.Format(CultureInfo.InvariantCulture,
                              "Su mensaje para {0} enviado el {1:dd/MM} a las {1:HH:mm} ha sido entregado el {2:dd/MM} a las {2:HH:mm}",
                              number, sended, delivered)))
        End If
    End Sub

    Private Sub store(sender As String, timeStamp As String, text As String)
        storage(nextIndex) = New StoredSms With {.Sender = sender, .TimeStamp = timeStamp, .Text = text}
        announcements.Enqueue(nextIndex)
        nextIndex += 1
    End Sub

    ''' <summary>
    ''' yy/MM/dd,hh:mm:ss+zz, con la zona en cuartos de hora
    ''' </summary>
    Private Function serviceTimeStamp(t As DateTime) As String
        Dim quarters = CInt(TimeZoneInfo.Local.GetUtcOffset(t).TotalMinutes / 15)
        Return t.ToString("yy/MM/dd,HH:mm:ss", CultureInfo.InvariantCulture) &
               If(quarters < 0, "-", "+") & Math.Abs(quarters).ToString("00")
    End Function

    Private Sub watch(folder As String)
        Do
            For Each f In Directory.GetFiles(folder).OrderBy(Function(n) n)
                Dim lines = File.ReadAllLines(f)
                If lines.Length < 2 Then Continue For
                SyncLock lck
                    store(lines(0), lines(1), String.Join(vbLf, lines.Skip(2)))
                End SyncLock
                File.Delete(f)
            Next

            SyncLock lck
                For Each r In reports.Where(Function(x) x.Key <= Now).ToList()
                    reports.Remove(r)
                    store(NetworkNumber, serviceTimeStamp(r.Key), r.Value)
                Next

                ' +CMTI nunca en medio de una respuesta: sólo cuando el equipo ya ha hablado y la
                ' línea lleva un rato en calma; el que ya se ha listado no se anuncia
                If smsNumber Is Nothing AndAlso line.Length = 0 AndAlso lastByte <> DateTime.MinValue AndAlso
                   Now.Subtract(lastByte).TotalMilliseconds > 300 Then
                    While announcements.Count > 0
                        Dim index = announcements.Dequeue()
                        If storage.ContainsKey(index) AndAlso storage(index).Status = "REC UNREAD" Then
                            write(String.Format("{0}+CMTI: ""SM"",{1}{0}", vbCrLf, index))
                        End If
                    End While
                End If
            End SyncLock

            Thread.Sleep(200)
        Loop
    End Sub

End Module
