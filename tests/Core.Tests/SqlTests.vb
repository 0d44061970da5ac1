''' <summary>
''' Checks the SQL text that Core builds from a trigger's extracted fields, and the field list
''' offered for a trigger, by comparing whole strings. OrderTrigger builds the shared fixture:
''' fields mapped onto two tables, one key field, one field with no table and one disabled field.
''' The dialect number changes quoting, statement endings and comment markers.
''' </summary>
Public Class SqlTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    Private Shared Function OrderTrigger() As clsAccountTrigger
        Dim Trigger As New clsAccountTrigger
        With Trigger.FieldsToProcess
            .AddXML(New clsTriggerField With {.Name = "OrderNo", .InsertInto = "Orders", .InsertFieldName = "OrderNo", .KeyExists = True}.XML)
            .AddXML(New clsTriggerField With {.Name = "Customer", .InsertInto = "Orders", .InsertFieldName = "Customer Name"}.XML)
            .AddXML(New clsTriggerField With {.Name = "When", .InsertInto = "Orders", .InsertFieldName = "Date"}.XML)
            ' This field has no InsertInto table, so it appears in no statement but still appears
            ' in the field list.
            .AddXML(New clsTriggerField With {.Name = "Note", .InsertFieldName = "Note"}.XML)
            ' Disabled fields are left out of the statements, though AllFieldsList still lists
            ' this one.
            .AddXML(New clsTriggerField With {.Name = "Off", .InsertInto = "Orders", .InsertFieldName = "Off", .Enabled = False}.XML)
            .AddXML(New clsTriggerField With {.Name = "Qty", .InsertInto = "Order Lines", .InsertFieldName = "Qty"}.XML)
        End With
        Return Trigger
    End Function

    ' One statement per table, fields quoted for the dialect, parameters named after the fields.
    <Fact>
    Public Sub TriggerStatementsPerTable()
        Dim Trigger As clsAccountTrigger = OrderTrigger()

        ' There is one statement per table, in the order the tables first appear. Names with
        ' spaces, and Date, are bracketed, and parameter names turn spaces into underscores.
        Assert.Equal("INSERT INTO Orders (OrderNo, [Customer Name], [Date]) VALUES (@OrderNo, @Customer_Name, @Date)" & vbCrLf & vbCrLf &
                     "INSERT INTO [Order Lines] (Qty) VALUES (@Qty)" & vbCrLf & vbCrLf, Trigger.SQLInsertStatement())
        ' Dialect 2 quotes with backticks and ends each statement with a space and a semicolon.
        Assert.Equal("INSERT INTO Orders (OrderNo, `Customer Name`, `Date`) VALUES (@OrderNo, @Customer_Name, @Date) ;" & vbCrLf & vbCrLf &
                     "INSERT INTO `Order Lines` (Qty) VALUES (@Qty) ;" & vbCrLf & vbCrLf, Trigger.SQLStatement(2))
        ' The key field moves into the WHERE clause, and a table without one gets a comment
        ' instead of an UPDATE.
        Assert.Equal("UPDATE Orders SET [Customer Name] = @Customer_Name, [Date] = @Date WHERE OrderNo = @OrderNo" & vbCrLf & vbCrLf &
                     "-- No key fields for table [Order Lines] data will only be Inserted." & vbCrLf & vbCrLf, Trigger.SQLUpdateStatement())
        Assert.Equal("SELECT * FROM [Orders] WHERE [OrderNo] = @OrderNo" & vbCrLf & vbCrLf &
                     "-- No key fields for table [Order Lines] data will only be Inserted." & vbCrLf & vbCrLf, Trigger.SQLSelectStatement(3))
        ' With True, rows are selected by the message UID column instead of by a key, so both
        ' tables get a statement.
        Assert.Equal("SELECT * FROM Orders WHERE [em2db_msg_uid] = @UID" & vbCrLf & vbCrLf &
                     "SELECT * FROM [Order Lines] WHERE [em2db_msg_uid] = @UID" & vbCrLf & vbCrLf, Trigger.SQLSelectStatement(1, True))
    End Sub

    <Fact>
    Public Sub TriggerWithoutTablesSaysSo()
        Dim Trigger As New clsAccountTrigger
        Assert.Equal("-- No table names specified against extracted fields." & vbCrLf, Trigger.SQLInsertStatement(1))
        Assert.Equal("# No table names specified against extracted fields." & vbCrLf, Trigger.SQLInsertStatement(2))
        ' With the second argument True, the comment is dropped and the result is empty.
        Assert.Equal("", Trigger.SQLInsertStatement(1, True))
    End Sub

    ' The fields offered in the editor: built-in, extracted, organisation constants, action variables.
    <Fact>
    Public Sub AllFieldsListOfATriggerInItsAccount()
        ' Constants are tab-separated Name=Value pairs; the spaces around = in Vat are trimmed
        ' from the name.
        Dim Org As New clsUserOrganization With {.Constants = "Region=North" & vbTab & "Vat = 20"}
        Core.Organizations.Add(Org)
        Dim Account As New clsAccount With {.OrganizationID = Org.ID}
        Account.Triggers.Parent = Account
        Dim Trigger As clsAccountTrigger = Account.Triggers.Add(OrderTrigger())
        Dim SetTotal As Object = Trigger.ActionList.NewObject("Set")
        SetTotal.Name = "Total"
        Trigger.ActionList.AddXML(SetTotal.XML)

        ' Extracted fields come first in the order added, then constants, then action variables,
        ' each wrapped in % and joined by commas.
        Assert.Equal("%OrderNo%,%Customer%,%When%,%Note%,%Off%,%Qty%,%Region%,%Vat%,%Total%",
                     Core.GlobalSettings.AllFieldsList(Trigger, JustFields:=True, IncludeConstants:=True))
        Assert.StartsWith(Core.BuiltInFields & ",%OrderNo%,", Core.GlobalSettings.AllFieldsList(Trigger))
    End Sub

    <Theory>
    <InlineData("Total", 1, "Total")>
    <InlineData("Unit Price", 1, "[Unit Price]")>
    <InlineData("select", 2, "`select`")>
    <InlineData("Total", 3, "[Total]")>
    <InlineData("Order Date", 4, """Order Date""")>
    Public Sub SQLFieldQuotesPerDialect(Field As String, Dialect As Short, Expected As String)
        ' Dialect 1 quotes only names that need it, 2 backticks even a keyword, 3 brackets every
        ' name, and 4 uses double quotes.
        Assert.Equal(Expected, Core.SQLField(Field, Dialect))
    End Sub
End Class
