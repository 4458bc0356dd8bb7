Imports SolmeRel
Imports Xunit
Imports Response = SolmeRel.SolmeRelModemManager.BasicModemResponse
Imports ModemSms = SolmeRel.SolmeRelModemManager.ModemSms

Public Class CmglTests

    ''' <summary>
    ''' Builds a reply as if the modem had answered AT+CMGL="ALL" with these lines, one line per
    ''' entry, so decoding is tested without a port.
    ''' </summary>
    Private Shared Function Reply(ParamArray lines As String()) As Response
        Dim r As New Response With {.Command = "AT+CMGL=""ALL"""}
        r.Response.AddRange(lines)
        Return r
    End Function

    <Fact>
    Public Sub DecodesEightAndSixFieldHeadersAndBodiesOfSeveralLines()
        ' The first header has eight comma-separated fields, ending in a length of 10. The second
        ' has six, with no type and no length. Body lines are joined with a carriage return, and
        ' the blank line before OK is not taken as text.
        Dim list = Reply("",
                         "+CMGL: 3,""REC UNREAD"",""+34611111111"",,""26/12/14,10:15:30+04"",145,10",
                         "Hola",
                         "mundo",
                         "+CMGL: 7,""STO READ"",""612345678"",,""26/12/15,09:05:00+04""",
                         "uno",
                         "dos",
                         "",
                         "OK").DecodifyCmglResponse()

        Assert.Equal(2, list.Count)
        Assert.Equal(3, list(0).Index)
        Assert.Equal(ModemSms.SmsModemStatus.RecUnread, list(0).ModemStatus)
        Assert.Equal("+34611111111", list(0).Number)
        ' The two-digit year 26 is read as 2026.
        Assert.Equal(New Date(2026, 12, 14, 10, 15, 30), list(0).TimeStamp)
        Assert.Equal("Hola" & vbCr & "mundo", list(0).Text)

        Assert.Equal(7, list(1).Index)
        Assert.Equal(ModemSms.SmsModemStatus.StoRead, list(1).ModemStatus)
        ' When a header has no length field, Longitud stays at Int32.MinValue.
        Assert.Equal(Int32.MinValue, list(1).Longitud)
        Assert.Equal("uno" & vbCr & "dos", list(1).Text)
    End Sub

    <Fact>
    Public Sub RejectsABadHeaderAndAReplyThatDoesNotEndInOk()
        ' Seven fields, with the type present but the length missing, matches neither accepted
        ' header shape, so decoding throws.
        Dim ex = Assert.Throws(Of ApplicationException)(
            Sub() Reply("", "+CMGL: 1,""REC READ"",""+34611111111"",,""26/12/14,10:15:30+04"",145", "Hola", "", "OK").DecodifyCmglResponse())
        Assert.StartsWith("Error decodificando respuesta CMGL: Longitud campos incorrecta", ex.Message)

        ' A reply that ends in ERROR instead of OK decodes to Nothing, not to an empty list.
        Assert.Null(Reply("", "+CMGL: 1,""REC READ"",""+34611111111"",,""26/12/14,10:15:30+04"",145,4", "Hola", "", "ERROR").DecodifyCmglResponse())
    End Sub

End Class
