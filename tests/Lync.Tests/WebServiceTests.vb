Imports Email2DBLyncClient.Email2DBws

''' <summary>
''' The client's web service proxy against the web application on this machine (.ci/services/web.sh,
''' http://127.0.0.1:8090/). The client sets Url = WebServicesURL &amp; "Email2DBws.asmx" (MainViewModel,
''' ContactsViewModel); a proxy whose XML namespace differed from the service's would get a SOAP fault.
''' </summary>
Public Class WebServiceTests
    Private Const ServiceUrl As String = "http://127.0.0.1:8090/Email2DBws.asmx"

    ''' <summary>J3: the start-up check Test(serial hash); a reply containing "error" makes the client close.</summary>
    <Fact>
    Public Sub TestReachesTheServiceAndAnUnknownSerialIsRefused()
        Dim ws As New Email2DBWS With {.Url = ServiceUrl}
        Dim reply As String = ws.Test("not-a-registered-serial")
        Assert.Equal("Error:Access Denied", reply)
        Assert.Contains("error", reply.ToLower)
    End Sub

    ''' <summary>
    ''' J5/J7: presence reports go through AddMessage(UserName, Password, AccountID, TriggerID, MimeText);
    ''' the service checks text and account before the user, so "Access Denied" shows all five arrived.
    ''' </summary>
    <Fact>
    Public Sub AddMessageCarriesItsParametersToTheService()
        Dim ws As New Email2DBWS With {.Url = ServiceUrl}
        Dim mime As String = "From: a@example.org" & vbCrLf & "Subject: presence" & vbCrLf & vbCrLf & "From 'Free' To 'Busy'"
        Assert.Equal("Error:No AccountID Specified", ws.AddMessage("nobody", "wrong", "", "", mime))
        Assert.Equal("Error:Access Denied", ws.AddMessage("nobody", "wrong", "1", "1", mime))
    End Sub
End Class
