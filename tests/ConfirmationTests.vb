Imports SolmeRel
Imports Xunit
Imports Confirmation = SolmeRel.SolmeRelControlManager.SmsConfirmationRegExp

Public Class ConfirmationTests

    Private Const Delivered As String = "Su mensaje para +34612345678 enviado el 14/12 a las 10:15 ha sido entregado el 15/12 a las 09:05"
    Private Const Pending As String = "Su mensaje para +34612345678 enviado el 14/12 a las 10:15 está pendiente de entrega"

    ''' <summary>
    ''' Definición del informe de entrega del módem de pruebas (o del pendiente)
    ''' </summary>
    Public Shared Function Definition(type As Confirmation.ConfirmationTypes) As Confirmation
        ' The two types differ only in the regex that recognises the text. The item definitions
        ' are shared, so in a pending report the second date and time occurrences do not exist.
        Dim d As New Confirmation()
        d.ConfirmationType = type
        If type = Confirmation.ConfirmationTypes.DeliverdConfirmation Then
            d.RegExp = New Text.RegularExpressions.Regex("^Su mensaje para \S+ enviado el .* ha sido entregado el ")
        Else
            d.RegExp = New Text.RegularExpressions.Regex("^Su mensaje para \S+ enviado el .* pendiente de entrega")
        End If
        d.NumberDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\+?\d{9,}", .Occurrence = 1}
        d.SendedDateDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d/\d\d", .Occurrence = 1, .Format = "dd/MM"}
        d.SendedTimeDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d:\d\d", .Occurrence = 1, .Format = "HH:mm"}
        d.DeliveredDateDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d/\d\d", .Occurrence = 2, .Format = "dd/MM"}
        d.DeliveredTimeDefinition = New Confirmation.ItemDefinition With {.RegExpStr = "\d\d:\d\d", .Occurrence = 2, .Format = "HH:mm"}
        Return d
    End Function

    <Fact>
    Public Sub EvalReadsDeliveredAndDeliveringReports()
        ' Reports carry no year, and Eval gives the parsed dates the current year.
        Dim year = Now.Year

        Dim r = Definition(Confirmation.ConfirmationTypes.DeliverdConfirmation).Eval(Delivered)
        Assert.Equal(Confirmation.ConfirmationTypes.DeliverdConfirmation, r.ConfirmationType)
        Assert.Equal("+34612345678", r.Number)
        Assert.Equal(New Date(year, 12, 14, 10, 15, 0), r.Sended)
        Assert.Equal(New Date(year, 12, 15, 9, 5, 0), r.Delivered)

        ' In a pending report the missing second date and time leave Delivered at Date.MinValue
        ' instead of raising an error.
        r = Definition(Confirmation.ConfirmationTypes.DeliveringConfirmation).Eval(Pending)
        Assert.Equal(Confirmation.ConfirmationTypes.DeliveringConfirmation, r.ConfirmationType)
        Assert.Equal(New Date(year, 12, 14, 10, 15, 0), r.Sended)
        Assert.Equal(Date.MinValue, r.Delivered)
    End Sub

    <Fact>
    Public Sub EvalForceSecondReplacesTheSeconds()
        Dim d = Definition(Confirmation.ConfirmationTypes.DeliverdConfirmation)
        ' After parsing HH:mm the seconds are zero, and 75 carries into the minute: 10:15 becomes
        ' 10:16:15 and 09:05 becomes 09:06:15.
        d.ForceSecond = 75

        Dim r = d.Eval(Delivered)
        Assert.Equal(New Date(Now.Year, 12, 14, 10, 16, 15), r.Sended)
        Assert.Equal(New Date(Now.Year, 12, 15, 9, 6, 15), r.Delivered)
    End Sub

    <Fact>
    Public Sub EvalFailsOnAnItemOutOfRangeAndIgnoresOtherTexts()
        Dim d = Definition(Confirmation.ConfirmationTypes.DeliverdConfirmation)
        ' A text the recognising regex does not match gives NoConfirmation rather than an
        ' exception.
        Assert.Equal(Confirmation.ConfirmationTypes.NoConfirmation, d.Eval("Hola, ¿vienes mañana?").ConfirmationType)

        ' There is no third HH:mm in the delivered text. For a delivered report this is an error,
        ' unlike the absent delivery time of the pending report above.
        d.DeliveredTimeDefinition.Occurrence = 3
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() d.Eval(Delivered))
        Assert.Equal("Error interpretando valores en SmsConfirmationData", ex.Message)
    End Sub

    <Fact>
    Public Sub IsConfirmationSmsTakesTheFirstDefinitionThatMatches()
        Dim manager As New SolmeRelControlManager()
        ' Definitions are tried in list order, and the first one whose regex matches decides the
        ' type.
        manager.SetSmsDefinitions(New List(Of Confirmation) From {
            Definition(Confirmation.ConfirmationTypes.DeliveringConfirmation),
            Definition(Confirmation.ConfirmationTypes.DeliverdConfirmation)})
        ' The same data object is reused across calls, and each call overwrites it. When nothing
        ' matches, the type is reset to NoConfirmation and Number to Nothing.
        Dim data As New Confirmation.SmsConfirmationData

        Assert.True(manager.IsConfirmationSms(Pending, data))
        Assert.Equal(Confirmation.ConfirmationTypes.DeliveringConfirmation, data.ConfirmationType)
        Assert.True(manager.IsConfirmationSms(Delivered, data))
        Assert.Equal(Confirmation.ConfirmationTypes.DeliverdConfirmation, data.ConfirmationType)

        Assert.False(manager.IsConfirmationSms("Hola", data))
        Assert.Equal(Confirmation.ConfirmationTypes.NoConfirmation, data.ConfirmationType)
        Assert.Null(data.Number)
    End Sub

End Class
