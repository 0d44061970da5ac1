''' <summary>
''' The validation page a message's recipient opens: id = &lt;EdgeQueue RecordNo&gt;-&lt;base64 MD5 of the UID without brackets&gt;.
''' </summary>
Public Class ValidateTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so each test starts from the seed data.
        Reset()
    End Sub

    Private Shared Function Waiting() As String
        ' Queues one message for A1 waiting on validation action V1, with an expiry far ahead and
        ' Processed set to 1.
        Exec("EdgeQueue", "INSERT INTO EdgeQueue(AccountID,Source,UID,DateAdded,MessageDate,ValidateActionID,ValidateInputFieldsXML,ValidateConfirmationMessage," &
            "ValidateExpires,Processed,Mime) VALUES ('A1','Mail','<v1@example.com>','2026-12-01 10:00:00','2026-12-01 10:00:00','V1','','Please confirm order 5'," &
            "'2036-12-01 00:00:00',1,'Subject: Order 5')")
        ' The id joins the row's RecordNo and the hash of the UID without its angle brackets. The
        ' hash is URL-encoded because base64 may contain '+', '/' and '='.
        Return Scalar("EdgeQueue", "SELECT max(RecordNo) FROM EdgeQueue").ToString() & "-" & HttpUtility.UrlEncode(Hash("v1@example.com"))
    End Function

    <Fact>
    Public Sub AcceptQueuesTheMessageWithTheSurveyFields()
        Dim B As New Browser()
        ' The x-qty query value fills survey field Qty, whose prompt is hidden.
        Dim Page As String = B.Open("/validate.aspx?id=" & Waiting() & "&x-qty=7")
        Assert.Contains("Please confirm order 5", Page)
        Assert.Contains("value=""Accept""", Page)
        Assert.Contains("Validation complete. Thank you for validating the message. You accepted the message.", B.Post("btnSubmit", "Accept"))
        ' Accepting sets Processed to 0 and stores the entered fields together with their
        ' AssignTo.
        Assert.Equal(0L, CLng(Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue")))
        Assert.Equal("<InputFields><Field><Name>Qty</Name><Value>7</Value><AssignTo>Quantity</AssignTo></Field></InputFields>",
            CStr(Scalar("EdgeQueue", "SELECT ValidateInputFieldsXML FROM EdgeQueue")))
    End Sub

    <Fact>
    Public Sub RejectMarksTheMessageRejected()
        Dim B As New Browser()
        B.Open("/validate.aspx?id=" & Waiting())
        Assert.Contains("You did not accept the message.", B.Post("btnReject", "Do Not Accept"))
        ' Rejecting sets Processed to 200 and moves the expiry to a fixed past date.
        Assert.Equal(200L, CLng(Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue")))
        Assert.Equal("2001-01-01 01:00:00", Convert.ToDateTime(Scalar("EdgeQueue", "SELECT ValidateExpires FROM EdgeQueue")).ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub

    <Fact>
    Public Sub WrongIdsAreTurnedAway()
        Dim Id As String = Waiting()
        ' The right RecordNo paired with another hash is refused, just like a missing row.
        Assert.Contains("Message does not exist or is not waiting for validation.", Fetch("validate.aspx?id=" & Id.Split("-"c)(0) & "-" & HttpUtility.UrlEncode(Hash("other"))))
        Assert.Contains("No Message ID", Fetch("validate.aspx"))
        Assert.Contains("Validation Response Page Test Successful.", Fetch("validate.aspx?id=test"))
        ' None of the refused or test requests changed the queued row.
        Assert.Equal(1L, CLng(Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue")))
    End Sub
End Class
