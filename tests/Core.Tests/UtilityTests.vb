Imports System.IO

Public Class UtilityTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    <Fact>
    Public Sub AddressesSplitIntoNameAddressAndDomain()
        Dim Text As String = """Ann Smith"" <Ann@Shop.Example>"
        Assert.Equal("Ann@Shop.Example", Core.JustAddress(Text))
        Assert.Equal("Ann Smith", Core.JustName(Text))
        ' The result is lower-cased so only the domain text is checked, not its case.
        Assert.Equal("shop.example", Core.JustDomain(Text).ToLower)
        ' The scheme, the www prefix and the path are dropped.
        Assert.Equal("shop.example", Core.DNSDomain("http://www.shop.example/cart"))
        Assert.Equal("a@x.test", Core.StripBrackets("<a@x.test>"))
    End Sub

    ' With All, every address is found once; a display name holding "@" is skipped by starting at "<".
    <Fact>
    Public Sub EmailAddressesAreExtracted()
        Assert.Equal("bob@y.test", Core.ExtractEmailAddress("""bob@old"" <bob@y.test>"))
        ' The third entry differs from the first only in case and is dropped, so duplicates are
        ' matched ignoring case.
        Assert.Equal("a@x.test,c@z.test", Core.ExtractEmailAddress("""a@old"" <a@x.test>, ""c@old"" <c@z.test>, <A@X.test>", True))
        Assert.Equal("", Core.ExtractEmailAddress("no address here"))
        ' With True, only the second of the two IP addresses comes back.
        Assert.Equal("198.51.100.7", Core.ExtractIPAddress("from 10.0.0.5 via 198.51.100.7", True))
        ' URLs are found with a scheme or a leading www, and the comma after one is not part of
        ' it.
        Assert.Equal("https://a.test,www.b.test,http://c.test", Core.ExtractURL("see https://a.test or www.b.test, then http://c.test", True))
    End Sub

    <Fact>
    Public Sub ControlTokensBecomeCharacters()
        ' A \n\r pair becomes one CR LF and a lone \n becomes a LF. Angle-bracket tokens such as
        ' ESC become their control characters.
        Assert.Equal("a" & vbCrLf & "b" & vbTab & "c" & vbCr & "d" & vbLf & Chr(27), Core.CRLFReplace("a\n\rb\tc<CR>d\n<ESC>"))
        ' Leading and trailing tabs, spaces and non-breaking spaces are cut, and the inner line
        ' break becomes one space.
        Assert.Equal("Hello world", Core.TrimBlanks(vbTab & "Hello" & vbCrLf & "world " & Chr(160)))
        Dim Text As String = "one" & vbCrLf & "two" & vbLf & "three"
        ' Text is passed by reference: each call returns the first line and removes that line and
        ' its CR LF or LF from Text.
        Assert.Equal("one", Core.ExtractLine(Text))
        Assert.Equal("two", Core.ExtractLine(Text))
        Assert.Equal("three", Text)
        Text = "four" & vbLf
        Assert.Equal("four", Core.ExtractLine(Text))
        Assert.Equal("", Text)
    End Sub

    <Fact>
    Public Sub TagsAndListsAreRead()
        ' Tag names match ignoring case and attributes are skipped; a tag with no closing tag
        ' gives an empty string.
        Assert.Equal("hi", Core.ExtractTag("a", "<x><A id='1'>hi</a></x>"))
        Assert.Equal("", Core.ExtractTag("b", "<b>open"))
        Assert.True(Core.IsWordInList("Total, Tax ,", "tax"))
        Assert.Equal("a,b,", Core.AppendToEndIfCharMissing("a,b", ","))
        Assert.Equal("a,b", Core.RemoveEndCharIfPresent("a,b,", ","))
        Assert.Equal(3, Core.CountChar("a.b.c.d", "."))
    End Sub

    ' SQL values: quotes doubled, line breaks flattened or spelled out per dialect.
    <Theory>
    <InlineData(0, "'O''Brien said hi'")>
    <InlineData(1, "'O''Brien' + CHAR(13) + CHAR(10) + 'said' + CHAR(9) + 'hi'")>
    <InlineData(3, "'O''Brien' + CHR$(13) + CHR$(10) + 'said' + CHR$(9) + 'hi'")>
    Public Sub SQLValuesAreFormattedPerDialect(Dialect As Short, Expected As String)
        ' Dialect 0 turns the line breaks and the tab into spaces on one line. Dialects 1 and 3
        ' close the literal and join character codes with +.
        Assert.Equal(Expected, Core.FormatSQLFieldValue("O'Brien" & vbCrLf & "said" & vbTab & "hi", Dialect))
    End Sub

    <Fact>
    Public Sub HashesAndEncodingsMatchTheWebService()
        Assert.Equal("CY9rzUYh03PK3k6DJie09g==", Core.MD5Hash("test"))
        ' The trailing space and the = padding are ignored.
        Assert.True(Core.Base64Compare("CY9rzUYh03PK3k6DJie09g== ", "CY9rzUYh03PK3k6DJie09g"))
        ' Escapes use lower-case hex, and a space becomes +.
        Assert.Equal("a%2bb+c%2fd%3d", Core.URLEncode("a+b c/d="))
        Assert.Equal("a+b c/d=", Core.URLDecode("a%2bb+c%2fd%3d"))
        Assert.Equal("secret", Core.DecryptString(Core.EncryptString("secret", ""), ""))
        Assert.NotEqual("secret", Core.EncryptString("secret", ""))
    End Sub

    <Fact>
    Public Sub FilesAreWrittenReadAndRemoved()
        Dim Folder As String = Path.Combine(TestSettings.DataDir, "files", "deep")
        Core.CheckDir(Folder)
        Dim Name As String = Path.Combine(Folder, "note.txt")
        Assert.True(Core.WriteTextFile(Name, "line 1" & vbCrLf & "line 2"))
        Assert.Equal("line 1" & vbCrLf & "line 2", Core.ReadFileToString(Name))
        Core.KillFile(Name, True)
        Assert.False(File.Exists(Name))
        ' Reading a missing file gives an empty string instead of an error.
        Assert.Equal("", Core.ReadFileToString(Name))
        Assert.Equal("C:\data\report.pdf", Core.AddFileNameIfNoFileName("C:\data\", "report.pdf"))
        Assert.Equal("report.pdf", Core.ExtractFilename("C:\data\report.pdf"))
    End Sub
End Class
