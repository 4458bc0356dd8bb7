' Módem de pruebas: el stand-in de stubs/ModemStandIn en un pseudo-terminal hecho por socat, con su
' carpeta de entrada, y una base de datos nueva hecha con src/Sms.sql. El proceso de pruebas necesita
' LD_PRELOAD con stubs/tiocm-preload.so (lo pone el comando de pruebas del README).
Imports System.Data.SqlServerCe
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Xunit

Public Class StandInModem
    Implements IDisposable

    Public Class SmsRow
        Public Id As Long
        Public Type As Long
        Public Number As String
        Public Text As String
        Public ReferenceId As Long?
        Public SendStatus As Long?
    End Class

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("solmerel").FullName
    Public ReadOnly PortName As String = Path.Combine(Folder, "modem")
    Public ReadOnly ConnectionString As String = "Data Source=" & Path.Combine(Folder, "sms.sdf")
    Public ReadOnly Line As String = Path.Combine(Folder, "line")
    Private ReadOnly inbox As String = Directory.CreateDirectory(Path.Combine(Folder, "in")).FullName
    Private socat As Process
    Private files As Integer = 0

    Public Sub New()
        Using con As New SqlCeConnection(ConnectionString)
            con.Open()
            Using com As New SqlCeCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Sms.sql")), con)
                com.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Start()
        Dim standIn = Path.Combine(AppContext.BaseDirectory, "ModemStandIn.dll")
        socat = Process.Start("socat", {"pty,raw,echo=0,link=" & PortName, String.Format("EXEC:dotnet {0} {1}", standIn, inbox)})
        WaitFor(Function() File.Exists(PortName))
    End Sub

    ''' <summary>
    ''' Un módem mudo: lo que se escribe en el puerto queda en el fichero Line
    ''' </summary>
    Public Sub StartSilent()
        socat = Process.Start("socat", {"-u", "pty,raw,echo=0,link=" & PortName, "CREATE:" & Line})
        WaitFor(Function() File.Exists(PortName))
    End Sub

    ''' <summary>
    ''' Deja un SMS en la carpeta de entrada del módem (escrito aparte y movido, para que llegue entero)
    ''' </summary>
    Public Sub Drop(sender As String, timeStamp As String, text As String)
        files += 1
        Dim tmp = Path.Combine(Folder, files.ToString())
        File.WriteAllText(tmp, sender & vbLf & timeStamp & vbLf & text & vbLf)
        File.Move(tmp, Path.Combine(inbox, files.ToString("000")))
    End Sub

    Public Function Rows() As List(Of SmsRow)
        Dim list As New List(Of SmsRow)
        Using con As New SqliteConnection(ConnectionString)
            con.Open()
            Dim com = con.CreateCommand()
            com.CommandText = "SELECT Id, Type, Number, Text, ReferenceId, SendStatus FROM Sms ORDER BY Id"
            Using r = com.ExecuteReader()
                While r.Read()
                    list.Add(New SmsRow With {.Id = r.GetInt64(0), .Type = r.GetInt64(1), .Number = r.GetString(2), .Text = r.GetString(3),
                                              .ReferenceId = If(r.IsDBNull(4), CType(Nothing, Long?), r.GetInt64(4)),
                                              .SendStatus = If(r.IsDBNull(5), CType(Nothing, Long?), r.GetInt64(5))})
                End While
            End Using
        End Using
        Return list
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim limit = Now.AddSeconds(seconds)
        While Not condition()
            Assert.True(Now < limit, "Tiempo agotado esperando")
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If socat IsNot Nothing Then socat.Kill(True) : socat.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
