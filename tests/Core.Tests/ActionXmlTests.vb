Public Class ActionXmlTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    <Fact>
    Public Sub ActionXmlRoundTripsThroughNewObject()
        Dim Actions As New colActions
        Dim Sent As clsActionExIMSend = Actions.NewObject("ExchangeIMSend")
        Sent.SendTo = "ops@example.com"
        Sent.Message = "Order <%OrderNo%> & done"
        Sent.Enabled = True

        Dim Loaded As clsActionExIMSend = Actions.AddXML(Sent.XML)

        Assert.NotNull(Loaded)
        Assert.Equal(Sent.ID, Loaded.ID)
        Assert.Equal("ops@example.com", Loaded.SendTo)
        Assert.Equal("Order <%OrderNo%> & done", Loaded.Message)
        Assert.Equal(1, Actions.Count)
    End Sub
End Class
