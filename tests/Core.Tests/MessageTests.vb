''' <summary>
''' Checks what clsMessage derives from the text and trigger it is given: parsed and editable
''' headers, the sender IP and message ID, the fields and SQL that a trigger lays out, the body
''' digest, the keyword index and the content hash. Each test builds its own message, and setting a
''' property such as MessageHeader or Trigger is enough to bring the derived values up to date.
''' </summary>
Public Class MessageTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    ''' <summary>
    ''' There are two Received lines, a Subject folded onto a tab-indented line, and an IP in
    ''' brackets: three distinct header names.
    ''' </summary>
    Private Const RawHeaders As String = "Received: from a.example by b.example" & vbCrLf &
        "Subject: Order 42" & vbCrLf & vbTab & "for Acme" & vbCrLf &
        "X-Originating-IP: [203.0.113.9]" & vbCrLf &
        "Received: from mx.example ([198.51.100.7])" & vbCrLf

    ' Headers: folded lines joined, repeated names keep the last, lookups ignore case, edits rebuild the text.
    <Fact>
    Public Sub HeadersParseAndEdit()
        Dim Message As New clsMessage With {.MessageHeader = RawHeaders, .MessageID = "<id-1@example>"}

        ' The count is 3 and not 4 because the two Received lines share one name.
        Assert.Equal(3S, Message.NoHeaders)
        Assert.Equal("Order 42 for Acme", Message.HeaderValue("SUBJECT"))
        Assert.Equal("from mx.example ([198.51.100.7])", Message.HeaderValue("Received"))
        ' The brackets around the X-Originating-IP value are removed. The angle brackets are
        ' likewise stripped from MessageID.
        Assert.Equal("203.0.113.9", Message.FromIP)
        Assert.Equal("id-1@example", Message.MessageID)

        ' AddHeader on an existing name appends the value after a space. A new name goes to the
        ' end. RemoveHeader matches the name without regard to case.
        Message.AddHeader("Subject", "(copy)")
        Message.AddHeader("X-Tag", "blue")
        Message.RemoveHeader("received")

        Assert.Equal("Subject: Order 42 for Acme (copy)" & vbCrLf & "X-Originating-IP: [203.0.113.9]" & vbCrLf &
                     "X-Tag: blue" & vbCrLf & vbCrLf, Message.MessageHeader)
        ' HeaderName is 1-based: after the edits the order is Subject, X-Originating-IP, X-Tag.
        Assert.Equal("X-Tag", Message.HeaderName(3))
        Dim Folded As New clsMessage With {.MessageHeader = "Subject: Order 42" & vbCrLf & vbTab & "for Acme" & vbCrLf}
        Assert.Equal("Subject: Order 42 for Acme" & vbCrLf & vbCrLf, Folded.MessageHeader)
    End Sub

    <Fact>
    Public Sub FromIPFallsBackToTheLastPublicReceivedAddress()
        ' With no X-Originating-IP header, the private address in the Received line is passed over
        ' and the public one is returned.
        Dim Message As New clsMessage With {.MessageHeader = "Received: from lan (10.0.0.5) via 198.51.100.7" & vbCrLf}
        Assert.Equal("198.51.100.7", Message.FromIP)
    End Sub

    ' Setting the trigger lays out the fields to extract and, with a database update, its SQL.
    <Fact>
    Public Sub TriggerGivesTheFieldsToExtract()
        Dim Trigger As New clsAccountTrigger
        Trigger.FieldsToProcess.AddXML(New clsTriggerField With {.Name = "OrderNo", .InsertInto = "Orders", .InsertFieldName = "OrderNo", .KeyExists = True}.XML)
        Trigger.FieldsToProcess.AddXML(New clsTriggerField With {.Name = "Total", .InsertInto = "Orders", .InsertFieldName = "Total", .EnvironmentVarSet = True, .EnvironmentVarName = "TOTAL"}.XML)
        Dim Update As clsActionDB = Trigger.ActionList.NewObject("DatabaseUpdate")
        Update.UseInternal = True
        Trigger.ActionList.AddXML(Update.XML)

        ' Assigning Trigger is what lays out ExtractedFields and the SQL from the trigger's fields
        ' and its DatabaseUpdate action.
        Dim Message As New clsMessage With {.Trigger = Trigger}

        Assert.Equal(2, Message.ExtractedFields.Count)
        Assert.True(Message.ExtractedFields(1).KeyField)
        Assert.Equal("TOTAL", Message.ExtractedFields(2).EnvVar)
        Assert.True(Message.SQLBuiltIN)
        ' With UseInternal set, an INSERT is built with one parameter per field, in field order,
        ' and ends with two CRLFs.
        Assert.Equal("INSERT INTO [Orders] ([OrderNo], [Total]) VALUES (@OrderNo, @Total)" & vbCrLf & vbCrLf, Message.SQLStatement)
    End Sub

    <Fact>
    Public Sub DigestCollapsesBlanksAndCutsLongBodies()
        Dim Short1 As New clsMessage With {.Body = "  Hello" & vbCrLf & vbCrLf & "   world  "}
        ' The body is 100 "word"s joined by spaces: 499 characters. The digest keeps 247 of them
        ' (49 × "word " plus "wo") and adds "...", giving 250. Digest(12) gives "word word" plus
        ' "...".
        Dim Long1 As New clsMessage With {.Body = String.Join(" ", Enumerable.Repeat("word", 100))}

        Assert.Equal("Hello world", Short1.Digest)
        Assert.Equal(250, Long1.Digest.Length)
        Assert.EndsWith("word wo...", Long1.Digest)
        Assert.Equal("word word...", Long1.Digest(12))
    End Sub

    ' Keywords: words counted and sorted, common words, numbers and dates left out, URLs reduced to domains.
    <Fact>
    Public Sub KeywordsCountWordsAndDomains()
        Dim Message As New clsMessage With {.Subject = "FW: Invoice", .Body = "The invoice and the INVOICE for payment 2026 on 01/02/2026, see http://www.shop.example/cart?x=1 payment"}

        ' GetKeyword is 0-based and gives "count word". Invoice counts 3 because the subject is
        ' included and case is ignored.
        Assert.Equal("3 invoice", Message.GetKeyword(0))
        Assert.Equal("2 payment", Message.GetKeyword(1))
        Assert.Contains("shop.example", Message.WordIndex)
        Assert.DoesNotContain("2026", Message.WordIndex)
        Assert.DoesNotContain("the", Message.WordIndex.Split(","c).Select(Function(W) W.Trim))
        ' An index past the last keyword gives an empty string.
        Assert.Equal("", Message.GetKeyword(99))
    End Sub

    <Fact>
    Public Sub HashNoticesChangedContent()
        Dim Message As New clsMessage With {.MessageHeader = RawHeaders, .MessageText = "body"}
        Dim Hash As String = Message.HashMessage()

        ' The hash is MD5 over the header text followed by MessageText. HashChanged compares
        ' against the hash last taken, so it is False right after HashMessage.
        Assert.Equal(Core.MD5Hash(Message.MessageHeader & "body"), Hash)
        Assert.False(Message.HashChanged)
        Message.AddHeader("X-Tag", "changed")
        Assert.True(Message.HashChanged)
    End Sub
End Class
