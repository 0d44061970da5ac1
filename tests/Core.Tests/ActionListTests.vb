''' <summary>
''' Builds action lists and checks them: the block queries for If/Else/EndIf, ForEach/NextLoop and
''' Include, variable-name gathering, insertion order, the XAML description and the condition text.
''' Every list is filled through the Append helper or through NewObject then AddXML, so the objects
''' a test holds are the ones the list created from XML. Core.Snippets is shared state: a snippet
''' added to it in one test stays visible to the Include lookups of later tests.
''' </summary>
Public Class ActionListTests
    Public Sub New()
        ' xUnit builds a new instance for every test, so this setup runs before each one.
        TestSettings.Ensure()
    End Sub

    ''' <summary>
    ''' Made is late-bound, so Name can be set on any action class. The value returned is the list's
    ''' own object rebuilt from Made.XML, not Made, so IDs and positions taken from it match the
    ''' list.
    ''' </summary>
    Private Shared Function Append(ByVal List As colActions, ByVal ClassName As String, Optional ByVal VariableName As String = Nothing) As Object
        Dim Made As Object = List.NewObject(ClassName)
        If VariableName IsNot Nothing Then Made.Name = VariableName
        Return List.AddXML(Made.XML)
    End Function

    ' If / ForEach / Include / NextLoop / Else / EndIf: blocks, levels, enclosing block and the
    ' variable names, the snippet's own included (an Include of a deleted snippet adds none).
    <Fact>
    Public Sub BlocksAndVariableNamesOfANestedList()
        ' The snippet must be in Core.Snippets before the list is queried: the Include finds its
        ' actions by SnippetID, and its Set adds "Tax" to the outer list's variables.
        Dim Snippet As New clsSnippet With {.ID = "TaxSnippet", .Name = "Tax"}
        Append(Snippet.ActionList, "Set", "Tax")
        Core.Snippets.Add(Snippet)

        Dim List As New colActions
        Dim IfAction As Object = Append(List, "If")
        Append(List, "Set", "Total")
        Dim Loop1 As Object = Append(List, "ForEach")
        Dim Include As Object = List.NewObject("Include")
        Include.SnippetID = "TaxSnippet"
        ' Include is replaced by the object AddXML returned so that its ID refers to the list
        ' member.
        Include = List.AddXML(Include.XML)
        Append(List, "NextLoop")
        Append(List, "Else")
        Dim Other As Object = Append(List, "Set", "Other")
        Append(List, "EndIf")
        ' This Include names a snippet that is not in Core.Snippets and stands after EndIf. It
        ' adds no variable and leaves the blocks closed.
        Dim Lost As Object = List.NewObject("Include")
        Lost.SnippetID = "Deleted"
        List.AddXML(Lost.XML)

        ' Names come in list order: Total from the direct Set, Tax through the Include, Other
        ' after Else.
        Assert.Equal("Total,Tax,Other", List.VariableNamesList())
        Assert.Equal("%Total%,%Tax%,%Other%", List.VariableNamesListWithPercents())
        ' With "Total,Other" passed in, only Tax is returned, so the names in the argument are
        ' left out.
        Assert.Equal("Tax", List.VariableNamesList("Total,Other"))
        Assert.True(List.IFBlocksClosed)
        Assert.True(List.LoopBlocksClosed)
        Assert.True(List.IFElseBlocksClosed)
        Assert.True(List.IFBlockHasEndIf(IfAction.ID))
        Assert.True(List.LoopBlockHasNextLoop(Loop1.ID))
        ' The Include sits one If and one ForEach deep, giving 1 + 1 = 2 as a Short.
        Assert.Equal(2S, List.IFBlockLevel(Include.ID) + List.LoopBlockLevel(Include.ID))
        Assert.Equal(Loop1.ID, List.BlockID(Include.ID))
        Assert.Equal(IfAction.ID, List.IFBlockID(Include.ID))
        Assert.Equal(IfAction.ID, List.BlockID(Other.ID))
        ' NextLoop closed the loop before Else, so Other is in no loop block and its enclosing
        ' block is the If.
        Assert.Equal("", List.LoopBlockID(Other.ID))
    End Sub

    <Fact>
    Public Sub OpenBlocksAreReported()
        Dim List As New colActions
        Dim IfAction As Object = Append(List, "If")
        Dim Loop1 As Object = Append(List, "ForEach")
        ' Else comes while the ForEach is still open, and neither EndIf nor NextLoop follows.
        Append(List, "Else")

        Assert.False(List.IFBlocksClosed)
        Assert.False(List.LoopBlocksClosed)
        Assert.False(List.IFElseBlocksClosed)
        Assert.False(List.IFBlockHasEndIf(IfAction.ID))
        Assert.False(List.LoopBlockHasNextLoop(Loop1.ID))
    End Sub

    <Fact>
    Public Sub InsertAndSwapKeepTheOrder()
        Dim List As New colActions
        Dim First As Object = Append(List, "Comment")
        Dim Last As Object = Append(List, "Popup")

        ' Trace: [First, Last], then [First, Middle, Last], then [Front, First, Middle, Last]. The
        ' AddAfter with an unknown ID returns Nothing and adds nothing. Swap(4, 1) on 1-based
        ' positions gives [Last, First, Middle, Front], so Middle is number 3.
        Dim Middle As Object = List.AddAfter(List.NewObject("Print"), First.ID)
        Dim Front As Object = List.AddBefore(List.NewObject("Run"), First.ID)
        Assert.Null(List.AddAfter(List.NewObject("Run"), "NoSuchID"))
        List.Swap(4, 1)

        Assert.Equal({Last.ID, First.ID, Middle.ID, Front.ID}, Enumerable.Range(1, List.Count).Select(Function(i) CStr(List(i).ID)))
        Assert.Equal(3, List.ActionNoFromID(Middle.ID))
    End Sub

    ' The description is XAML: well formed, the condition first, user text entity-encoded and cut.
    <Fact>
    Public Sub DescriptionIsWellFormedXaml()
        Dim Send As New clsActionExIMSend With {.SendTo = "ops & <sales>", .Condition = "<Line>And|%Customer%|?|Bob</Line>",
            .ScheduleSend = True, .ScheduleInterval = 5, .SchedulePeriod = 1}

        Dim Description As String = Send.ActionDescription
        ' XElement.Parse throws on malformed markup, so a successful parse proves that the "&" and
        ' "<" in SendTo were entity-encoded.
        Dim Xaml As XElement = XElement.Parse(Description)

        Assert.Equal("TextBlock", Xaml.Name.LocalName)
        Assert.StartsWith("<TextBlock VerticalAlignment='Center'><Bold><Run Foreground='DarkRed' Text='If '/></Bold>And <Run Foreground='DarkBlue' Text='%Customer% '/>", Description)
        Assert.Contains("ops & <sales>", Xaml.Value)
        Assert.Contains("(Scheduled For 5 Minutes Time)", Xaml.Value)
        ' Text over 100 characters is cut: 120 x's become the first 100 plus "...", wrapped in a
        ' Run of the given colour after a leading space.
        Assert.Equal(" <Run Foreground='Red'>" & New String("x"c, 100) & "...</Run>", Core.MarkUp(New String("x"c, 120), "Red"))
        Assert.Equal("", Core.MarkUp(Nothing, "Red"))
        ' With no condition and no recipient, the description begins with the bold title alone,
        ' with no "If" run.
        Assert.StartsWith("<TextBlock VerticalAlignment='Center'><Bold>Send Message To Lync Users </Bold>", New clsActionExIMSend().ActionDescription)
    End Sub

    ''' <summary>
    ''' Each line is Join|Field|Operator|Value. The operator picks the phrase, and "len&gt;" also
    ''' wraps the field in Len() and leaves two spaces before the value.
    ''' </summary>
    <Theory>
    <InlineData("And|Subject|!?|spam", "If And Subject Does Not Contain spam")>
    <InlineData("And|Subject|*?|Re:", "If And Subject Starts With Re:")>
    <InlineData("Or|%Phone%|!|", "If Or %Phone% Is Blank")>
    <InlineData("And|%From%|email|", "If And %From% Is A Valid Email Address")>
    <InlineData("And|Body|len>|5", "If And Len(Body) >  5")>
    <InlineData("And|x|day=|2", "If And x Weekday Number Equal To 2")>
    Public Sub ConditionLinesReadAsText(Line As String, Expected As String)
        Assert.Equal(Expected, Core.ConditionFullText("<Line>" & Line & "</Line>"))
    End Sub

    <Fact>
    Public Sub ConditionWithScriptAndNone()
        Assert.Equal("No Condition", Core.ConditionFullText(""))
        ' ScriptEnabled -1 is True in VB and appends "And Script Returns True" after the condition
        ' lines, with a double space between them.
        Assert.Equal("If And a Contains b  And Script Returns True", Core.ConditionFullText("<Line>And|a|?|b</Line><ScriptEnabled>-1</ScriptEnabled>"))
    End Sub
End Class
