Partial Public Module Core
#Region " File / Path Manipulation "

    Public Function ReadFileToString(ByVal FileName As String) As String
        '*******************************************************************************
        'Purpose: To read the passed file name to a String
        'Inputs:  FileName to be opened an read
        'Outputs: String
        '*******************************************************************************
        Try
            If My.Computer.FileSystem.FileExists(FileName) Then
                Return My.Computer.FileSystem.ReadAllText(FileName)
            Else
                ' A missing file and an empty file both give "".
                Return ""
            End If

        Catch ex As Exception
            SystemError("ReadFileToString", "")
            Return ""
        End Try
    End Function

    Public Function ReadTextFile(ByVal FileName As String) As String
        '*******************************************************************************
        'Purpose: To read the passed file name to a string
        'Inputs:  FileName to be opened and read
        'Outputs: String
        '*******************************************************************************
        Try
            If My.Computer.FileSystem.FileExists(FileName) Then
                Return My.Computer.FileSystem.ReadAllText(FileName)
            Else
                Return ""
            End If
        Catch ex As Exception
            SystemError("ReadTextFile", "")
            Return ""
        End Try
    End Function

    Public Function WriteTextFile(ByVal FileName As String, ByRef Text As String, Optional ByRef Unicode_Renamed As Boolean = False) As Boolean
        '*******************************************************************************
        'Purpose: To write the passed Text to the passed file name
        'Inputs:    FileName to be opened and written to
        '           Text to be written to file
        'Outputs: Boolean True if successful, else False
        '*******************************************************************************
        Try
            ' Append is False, so an existing file is overwritten.
            My.Computer.FileSystem.WriteAllText(FileName, Text, False)
            Return True
        Catch ex As Exception
            SystemError("WriteTextFile", "")
            Return False

        End Try
    End Function

    Public Function JustAddress(ByVal Address As String) As String
        '**************************************************************************** 
        'Purpose: Extract just the email address from email text, ie, Johns
        '         <John@Yahoo.com> = John@Yahoo.com.
        'Input:   Email Text
        'Output:  Email Address
        '**************************************************************************** 
        Try
            ' Pos is Short, so a "<" beyond position 32767 overflows into the Catch and "" is
            ' returned.
            Dim Pos As Short
            Pos = InStr(1, Address, "<")
            If Pos > 0 Then
                Address = Mid(Address, Pos + 1)
                Pos = InStr(1, Address, ">")
                ' A "<" without a closing ">" keeps everything after the "<". Text with no "<" is
                ' returned whole, trimmed.
                If Pos > 0 Then Address = Mid(Address, 1, Pos - 1)
            End If
            Return Address.Trim
        Catch ex As Exception
            SystemError("JustAddress", "")
            Return ""
        End Try
    End Function

    Public Function JustName(ByVal Address As String) As String
        '**************************************************************************** 
        'Purpose: Extract the name (text before the <ADDRESS> from Email Text, ie,
        '         John <John@Yahoo.com> = John. If no name is found, return "".
        'Input:   Email Text
        'Output:  Email Name
        '**************************************************************************** 
        Try
            Dim Pos As Short
            Pos = InStr(1, Address, "<")
            If Pos > 0 Then

                Dim s As String
                s = Mid(Address, 1, Pos - 1).Trim
                If Mid(s, 1, 1) = Chr(34) Or Mid(s, 1, 1) = "'" Then s = Mid(s, 2)
                If s.Length > 0 AndAlso (Mid(s, s.Length, 1) = Chr(34) Or Mid(s, s.Length, 1) = "'") Then s = Mid(s, 1, s.Length - 1)
                Return s

            Else
                Return ""
            End If
        Catch ex As Exception
            SystemError("JustName", "")
            Return ""
        End Try
    End Function

    Public Function JustDomain(ByVal Address As String) As String
        '**************************************************************************** 
        'Purpose: Extract just the DOMAIN from an email NAME@DOMAIN.COM (or any other
        '         possible variation of EMAIL@blahblah.com).
        'Inputs:  Address
        'Outputs: Domain name
        'Effects: Changes Address to lower case
        '****************************************************************************

        Try

            Dim Pos As Short

            Address = JustAddress(Address)
            Pos = InStr(1, Address, "@")
            If Pos > 0 Then Address = Mid(Address, Pos + 1)
            ' Without "@", the whole address is returned lower-cased as the domain.
            Return Address.ToLower.Trim

        Catch ex As Exception
            SystemError("JustDomaiN", "")
            Return ""
        End Try

    End Function

    Public Function DNSDomain(ByVal DNS As String) As String
        '**************************************************************************** 
        'Purpose: Extract just the DOMAIN from a DNS Name, ie, = 
        '         www.Shareware.com or ftp://ftp.yahoo.com/
        'Inputs:  DNS Name
        'Outputs: Domain name
        '****************************************************************************
        Try
            Dim Pos As Short

            Pos = InStr(1, DNS, "//")
            If Pos > 0 Then DNS = Mid(DNS, Pos + 2)
            Pos = InStr(1, DNS, "www.")
            If Pos > 0 Then DNS = Mid(DNS, Pos + 4)
            Pos = InStr(1, DNS, "/")
            If Pos > 0 Then DNS = Mid(DNS, 1, Pos - 1)
            Pos = InStr(1, DNS, ".")
            If Pos <> InStrRev(DNS, ".") Then 'could be an internal domain (here if only one . ie, Co.ab.us etc)
                ' The first label is dropped only when more than six characters follow the first
                ' dot. "ftp.yahoo.com" (dot at 4, length 13, 4 < 7) gives "yahoo.com", but
                ' "co.ab.us" (dot at 3, length 8, 3 < 2 fails) is returned whole.
                If Pos > 1 And Pos < Len(DNS) - 6 Then Return Mid(DNS, Pos + 1)
                Return DNS
            Else
                Return DNS

            End If
        Catch
            ' Failures here return "" without calling SystemError.
            Return ""
        End Try
    End Function


    Public Function ExtractLine(ByRef Text As String) As String
        '**********************************************************************************************
        'Purpose: Extract the first line of text from a longer string of text
        'Inputs:  Text
        'Outputs: First line of Text, Changes Text to start of 2nd line of text, or "" if 1 line
        '         (exculding end of line characters).  Successfully extracts multiple lines.
        'Note:    If the line is empty (but there are more lines still), returns "" (zero length) and
        '         removes and End of Line chars, so it can be called again.
        'Note:    End of Lines can be CRLF, LF, or CR only, ie, char 10 and/or char 13 for Mac, Unix, Win
        '**********************************************************************************************
        Dim s As String, Found As Boolean
        Try
            s = "" : Dim EOL As Short, Len2 As Integer
            Len2 = Text.Length
            For i As Integer = 1 To Len2
                EOL = Asc(Mid(Text, i, 1))
                If EOL = 10 Or EOL = 13 Then
                    Found = True
                    s = Mid(Text, 1, i - 1) 'If I take up last EOL char, then might make last ExtractLine line blank and seem logically only a single line
                    If i < Text.Length Then EOL = Asc(Mid(Text, i + 1, 1)) Else EOL = 0
                    ' Any two consecutive end-of-line characters count as one break, in either
                    ' order. So "ab" CRLF "cd" returns "ab" and leaves Text as "cd".
                    If EOL = 10 Or EOL = 13 Then Len2 = i + 2 Else Len2 = i + 1
                    Text = Mid(Text, Len2)
                    Exit For
                End If
            Next i
            ' With no end-of-line found, the whole Text is returned and Text is left unchanged. A
            ' caller looping until Text is empty must stop after this last line.
            If s.Length = 0 And Not (Found) Then Return Text Else Return s
        Catch
            Return ""
        End Try
    End Function

    Public Function ExtractFilename(ByVal Path As String) As String
        '********************************************************************************************
        'Purpose:  Backwards read the last "\" in a fully qualified path and return just the filename
        '          with the \ extension
        'Inputs:   PathName
        'Outputs:  File portion of filename
        '********************************************************************************************
        Try

            Dim Pos As Short = InStrRev(Path, "\")
            ' Without any "\" the result is "", not the input.
            If Pos > 0 Then Return Mid(Path, Pos + 1)
            Return ""

        Catch
            SystemError("ExtractFileName", "")
            Return ""
        End Try

    End Function

    Public Function ExtractTag(ByVal TagName As String, ByRef XML As String) As String
        '**************************************************************************************************************
        'Purpose:  Extract the tag data from the passed XML file
        'Inputs:   TagName, XML - Case Insensitive
        'Outputs:  Returns the data of the tag (not case sensitive)
        '          Returns "" if no tag found or TagName not found
        'Note:     If TAG is nested (either in side itself or within another TAG), then this WON'T
        '          always give you the correct end of tag.  Last "</" + tag + ">" is subject to the Text parsing problem.
        '**************************************************************************************************************
        Dim P1 As Integer, P2 As Integer, P3 As Integer 'Strings are 1,2,3... Byte() are 0,1,2,3
        Try

            P1 = InStr(1, XML, "<" + TagName + ">", CompareMethod.Text)
            ' A tag with attributes is matched by "<Tag ". Its content starts after the first ">"
            ' that follows it.
            If P1 = 0 Then P1 = InStr(1, XML, "<" + TagName + " ", CompareMethod.Text)
            If P1 > 0 Then
                P2 = InStr(P1, XML, ">", CompareMethod.Text)
                If P2 > 0 Then
                    P2 = P2 + 1
                    P3 = InStr(P2, XML, "</" + TagName + ">", CompareMethod.Text)
                    ' InStr gives 0 when the closing tag is missing, which this test rejects. For
                    ' "<a x='1'>hi</a>" and tag "a": P1 = 1, P2 = 10, P3 = 12, and the result is
                    ' "hi".
                    If P3 > P1 Then ' Changed from = 0 V1.4 to > 0's
                        Return Mid(XML, P2, P3 - P2)
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If

            Else
                Return "" 'not found
            End If

        Catch
            SystemError("ExtractTag", "")
            Return ""
        End Try
    End Function


    Public Function PrepareFileName(ByVal FileName As String, Optional ByRef ReplaceWith As String = "", Optional ByRef IsFolder As Boolean = False) As String
        '****************************************************************************
        'Purpose:  Prepare the Filename to be a valid filename for the Windows OS
        'Inputs:   FileName, ReplaceWith (replacement for invalid characters, default " "),
        '          IsFolder
        'Outputs:  Path part unchanged, followed by the name with invalid characters
        '          replaced, truncated to 250 characters and without leading or
        '          trailing periods
        'Calls:    TrimBlanks, SystemError
        '****************************************************************************
        Try

            Dim Pos As Short, i As Short, Len1 As Short, s As String, rwith As String, StartPos As Short = 1, s1 As String = ""
            Len1 = DDFPath.Length
            If ReplaceWith.Length > 0 Then rwith = ReplaceWith Else rwith = " "
            If FileName.Length > Len1 Then
                ' A name starting with DDFPath keeps that prefix untouched. DDFPath must be set:
                ' if it is Nothing, Length fails and the Catch returns "".
                If Mid(FileName, 1, Len1) = DDFPath Then StartPos = Len1
            End If
            If Not IsFolder Then 'Is a filename so keep the path and only prepare the filename
                Pos = InStrRev(FileName, "\")
                If Pos > StartPos Then StartPos = Pos 'Get the last "\" char such as 3 in "\5\55"
            End If
            If StartPos > 1 Then
                ' s1 is returned as it is and only the remainder is cleaned, so characters in s1
                ' are never replaced.
                s1 = Mid(FileName, 1, StartPos)
                FileName = Mid(FileName, StartPos + 1)
            End If
            s = TrimBlanks(FileName)
            s = Replace(s, "<", rwith)
            s = Replace(s, ">", rwith)
            s = Replace(s, "|", rwith)
            s = Replace(s, "?", rwith)
            s = Replace(s, "*", rwith)
            s = Replace(s, "..", ".")
            ' With the default replacement " ", this halves runs of spaces rather than removing
            ' them: four spaces become two.
            s = Replace(s, "  ", rwith)
            '> < | ? * are removed for folders too
            If Not IsFolder Then  ' NOT A Folder
                ' Folders keep ":", "/" and "\" so a nested folder path stays a path. File names
                ' lose them.
                s = Replace(s, ":", rwith)
                s = Replace(s, "/", rwith)
                s = Replace(s, "\", rwith)
            End If
            ' The 250 limit applies to the cleaned name only. s1 is added afterwards and is not
            ' counted.
            If s.Length > 250 Then s = Mid(s, 1, 250)    '250 + "c:\" = 256
            For i = 1 To s.Length
                If Asc(Mid(s, i, 1)) < 32 Then Mid(s, i, 1) = rwith 'ESCAPE CHARS LE 31 (because 32 is SPACE)
            Next
            'Since can't have a file name ending in a period get rid of trailing periods
            If Mid(s, s.Length, 1) = "." Then
                ' Strip off all the trailing periods
                Do
                    ' Both period loops stop at one character. A name made only of periods still
                    ' ends up as "" once the leading loop runs.
                    s = Mid(s, 1, s.Length - 1)
                Loop While s.Length > 1 And Mid(s, s.Length, 1) = "."
            End If
            'Strip leading periods.  Can't save in Win7
            If Mid(s, 1, 1) = "." Then
                Do
                    s = Mid(s, 2)
                Loop While s.Length > 1 And Mid(s, 1, 1) = "."
            End If

            Return s1 + s.Trim

        Catch
            SystemError("PrepareFilename", "")
            Return ""
        End Try

    End Function

    Public Function AddFileNameIfNoFileName(ByVal Path As String, ByVal FileName As String) As String
        ' *************************************************************************
        ' Purpose:  To look for a "\" as the last character in path denoting the
        '           end of the Path without the filename or if no FileName passed
        ' Inputs:   Path name, File Name
        ' Outputs:  AddFileNameIfNoFileName, Path, \, Filename
        ' *************************************************************************
        Try

            Dim Pos1 As Short, Pos2 As Short
            If Path.Length = 0 Then
                ' With an empty path the file name alone is returned, without any "\".
                Path = FileName
            Else
                Pos1 = InStrRev(Path, ".") 'NOTE: May be only folder "c:\windows\MyApp.new\MyLastFolder"
                Pos2 = InStrRev(Path, "\")
                ' "c:\data" with "x.txt" gives "c:\data\x.txt". "c:\data\y.eml" is returned
                ' unchanged because its last "." follows the last "\". "c:\App.new\Last" is
                ' treated as a folder.
                If Pos1 = 0 Or Pos1 < Pos2 Then 'last "." is before the "\" so it's a folder, not a filename ending with a .(ext)
                    If Mid(Path, Len(Path), 1) <> "\" Then
                        Path = Path + "\"  'c:\ if rootdir
                    End If
                    Path = Path + FileName
                End If
            End If
            Return Path

        Catch
            SystemError("AddFileNameIfNoFileName", "")
            Return ""
        End Try

    End Function

#End Region

#Region " String Utilities "
    Public Function CountChar(ByVal Data As String, ByVal Ch As String) As Integer
        '************************************************************************************************************************
        'Purpose:  To count the number of a specific instance of "Ch" (a character) int the date passed to the function (string)
        'Inputs:   Text data and character to find and count
        'Outputs:  Function returns the number of instances of "Ch" in Data (a string)
        '************************************************************************************************************************
        Try
            Dim i As Integer, Cnt As Integer = 0 'Strings are 1,2,3... Byte() are 0,1,2,3

            For i = 1 To Data.Length
                ' Mid returns one character, so a Ch of any other length never matches and the
                ' count is 0.
                If Mid(Data, i, 1) = Ch Then
                    Cnt = Cnt + 1
                End If
            Next

            Return Cnt
        Catch
            SystemError("CountChar", "")
            Return 0
        End Try

    End Function

    Public Function UnEscape(ByVal Text As String) As String
        '*******************************************************************************
        'Purpose:  To substitute leading "%HexDigit" in a file name to an ascii char
        'Inputs:   Text  String which contains %XX as an Ascii character embedded in
        '          the string such as %20 = SpaceChar.
        'Outputs:  Changes Text, Returns text with ascii char
        'Calls:    None
        'Example:  "a %21 string of text" = "a ! string of text"
        '*******************************************************************************
        Dim c As Integer, s As String, Unicode As String, Pos As Integer = 1
        Try

            Pos = InStr(1, Text, "%")
            If Pos > 0 Then
                Do
                    s = Mid(Text, Pos + 1, 2)
                    ' Only a "%" followed by two hex digits is decoded; any other "%" is kept,
                    ' so "100%" stays "100%".
                    If s Like "[0-9A-Fa-f][0-9A-Fa-f]" Then
                        c = Val("&h" & s)
                        ' Two hex digits give at most 255, so Chr is always used here. Values 128 to
                        ' 255 map through the system ANSI code page.
                        If c <= 256 Then Unicode = Chr(c) Else Unicode = ChrW(c)
                        If c < 32 Then Unicode = "" 'Delete ASCII Control Characters 1 to 31
                        If Pos > 1 Then
                            Text = Mid(Text, 1, Pos - 1) & Unicode & Mid(Text, Pos + 3)
                        Else
                            Text = Unicode & Mid(Text, Pos + 3)
                        End If
                    End If
                    ' The search restarts after Pos, so a "%" produced by %25 is kept rather than
                    ' decoded again.
                    Pos = InStr(Pos + 1, Text, "%")
                Loop While Pos <> 0
            End If
            ' Apostrophes are removed after decoding, so one produced by %27 is removed too.
            Pos = InStr(1, Text, "'") 'check for SQL apostrophe
            If Pos > 0 Then Text = Replace(Text, "'", "") 'Should never happen

            Return Text

        Catch
            SystemError("UnEscape", "")
            ' On failure the partly decoded Text is returned, not "".
            Return Text

        End Try
    End Function

#End Region

#Region " XAML Utilities "

    '********************************************************************************************************************
    'Purpose: To build the XAML text of a description, preceded by its condition
    'Input:   Description, Condition XML string
    'Output:  XAML text
    '********************************************************************************************************************
    Public Function MarkupClassDesc(ByVal Desc As String, Optional ByRef Condition As String = "") As String
        Dim s As String = "<TextBlock VerticalAlignment='Center'>"
        ' The condition text ends with Then, since NoThen is left False.
        If Len(Condition) > 0 Then s = s & ConditionFullText(Condition, True, False)
        s = s & "<Bold>" & HTMLEntityEncode(Desc) & " </Bold>"
        Return s
    End Function

    '********************************************************************************************************************
    'Purpose: To wrap text in a coloured XAML Run, optionally bold
    'Input:   Text, Color, Bold
    'Output:  XAML text, "" if no text
    '********************************************************************************************************************
    Public Function MarkUp(ByVal Text As String, ByVal Color As String, Optional ByVal Bold As Boolean = False) As String
        Try
            If Text Is Nothing Then Return ""
            If Text.Length > 0 Then
                If Color Is Nothing Then Color = ""
                ' Only CRLF pairs become spaces; a lone CR or LF passes through.
                Text = Replace(Text, vbCrLf, " ")
                Text = HTMLEntityEncode(Text)
                ' The cut is taken after entity encoding, so each entity uses several of the 100
                ' characters. The "..." marks text that was cut.
                If Text.Length > 100 Then Text = Mid(Text, 1, 100) & "..."
                Return " " & IIf(Bold, "<Bold>", "") & "<Run Foreground='" & Color & "'>" & Text & "</Run>" & IIf(Bold, "</Bold>", "")
            Else
                Return ""
            End If
        Catch
            SystemError("MarkUp", "")
            Return ""
        End Try
    End Function

    '********************************************************************************************************************
    'Purpose: To insert data from passed condition back into a condition line
    'Input:   Condition XML string, Mark up (boolean) = True (Wrap in colour), False (Normal)
    'Output:  Condition as a string
    '********************************************************************************************************************
    Public Function ConditionFullText(ByVal Condition As String, Optional ByVal MarkUp As Boolean = False, Optional ByVal NoThen As Boolean = False) As String

        Try
            Dim s1 As String = "", s2 As String = "", xml1 As clsXML, v As Object
            ' An empty condition gives "No Condition". A condition whose lines yield no text gives
            ' "".
            If Condition.Length = 0 Then Return "No Condition"
            xml1 = New clsXML
            xml1.XML = Condition
            ' Values pass through the Object v and are copied back into typed variables after each
            ' Extract call.
            v = s2
            xml1.Extract(v, "Line", False, False)
            s2 = v
            Do
                If s2.Length > 0 Then
                    ' Each Line value is "prefix|variable|operator|value". With fewer than four
                    ' parts, s(3) fails and the Catch returns "".
                    Dim s() As String = Split(s2, "|")
                    ' Order matters here: "!?" and "*?" are replaced before "!" and "?". Otherwise
                    ' "!?" would read "Is Blank?" and "*?" would read "*Contains".
                    s(2) = Replace(s(2), "!?", "Does Not Contain")
                    s(2) = Replace(s(2), "!", "Is Blank")
                    s(2) = Replace(s(2), "^", "Not Blank")
                    s(2) = Replace(s(2), "*?", "Starts With")
                    s(2) = Replace(s(2), "?", "Contains")
                    ' The length tests move the comparison into the variable text and blank the
                    ' operator. For example "And|Subject|len>|5" gives "And Len(Subject) &#62;
                    ' 5". The entity form is used only when MarkUp is True.
                    If s(2) = "len=" Then s(1) = "Len(" & s(1) & ") =" : s(2) = ""
                    If s(2) = "len>" Then s(1) = "Len(" & s(1) & ") " & If(MarkUp, "&#62;", ">") : s(2) = ""
                    If s(2) = "len<" Then s(1) = "Len(" & s(1) & ") " & If(MarkUp, "&#60;", "<") : s(2) = ""
                    If s(2) = "email" Then s(2) = "Is A Valid Email Address"
                    If s(2) = "hour>" Then s(2) = "Current Hour Greater Than"
                    If s(2) = "hour<" Then s(2) = "Current Hour Less Than"
                    If s(2) = "min>" Then s(2) = "Current Minute Greater Than"
                    If s(2) = "min<" Then s(2) = "Current Minute Less Than"
                    If s(2) = "day=" Then s(2) = "Weekday Number Equal To"
                    If MarkUp Then
                        ' Angle brackets in operator and value become entities so that values such
                        ' as "<5" do not break the XAML.
                        s(2) = Replace(s(2), "<", "&#60;")
                        s(2) = Replace(s(2), ">", "&#62;")
                        s(3) = Replace(s(3), "&", "&#38;")
                        s(3) = Replace(s(3), "<", "&#60;")
                        s(3) = Replace(s(3), ">", "&#62;")
                    End If
                    s1 = s1 & s(0) & IIf(MarkUp, "", " ")
                    If MarkUp Then
                        s1 = s1 & " <Run Foreground='" & SyntaxColor.IfVar & "' Text='"
                    End If
                    s1 = s1 & s(1) & " "
                    If MarkUp Then
                        s1 = s1 & "'/><Run Foreground='" & SyntaxColor.IfOperator & "' Text='"
                    End If
                    s1 = s1 & s(2) & " "
                    If MarkUp Then
                        s1 = s1 & "'/><Bold>"
                    End If
                    s1 = s1 & s(3)
                    If MarkUp Then
                        s1 = s1 & "</Bold>"
                    End If
                    s1 = s1 & " "
                End If
                v = s2
                xml1.Extract(v, "Line", False, False)
                s2 = v
            Loop Until s2.Length = 0
            Dim ScriptEnabled As Boolean
            v = ScriptEnabled
            xml1.Extract(v, "ScriptEnabled", False, False)
            ScriptEnabled = v
            If ScriptEnabled Then
                ' The script test is joined with " And " after any line conditions, or stands
                ' alone if there are none.
                If s1.Length > 0 Then s1 = s1 & " And "
                If MarkUp Then
                    s1 = s1 & "<Run Foreground='" & SyntaxColor.ConditionScript & "' Text='"
                End If
                s1 = s1 & "Script Returns True"
                If MarkUp Then
                    s1 = s1 & "'/>"
                End If
            End If
            s1 = s1.Trim
            If s1.Length > 0 Then
                If MarkUp Then
                    ' NoThen drops the trailing Then only in the markup form; plain text never
                    ' gets one.
                    s1 = "<Bold><Run Foreground='" & SyntaxColor.IfBlock & "' Text='If '/></Bold>" & s1 & IIf(Not NoThen, " <Bold><Run Foreground='" & SyntaxColor.IfBlock & "' Text=' Then '/></Bold>", "")
                Else
                    s1 = "If " & s1
                End If
            Else
                s1 = ""
            End If
            Return s1
        Catch
            SystemError("ConditionFullText", "")
            Return ""
        End Try
    End Function

#End Region

    Public Function StripQuotes(ByVal Data As String) As String
        '*********************************************************************************************************************
        'Purpose:   Remove quotes from front and back of string
        'Inputs:    Data
        'Outputs:   Data, without front and back quotes, else no change if the first character is not a quote
        '**********************************************************************************************************************
        Try

            If Data.Length > 0 Then
                If Mid(Data, 1, 1) = "'" Or Mid(Data, 1, 1) = Chr(34) Then Data = Mid(Data, 2)
                ' Each end is checked on its own, so mismatched quotes are removed too: "'abc\""
                ' becomes abc.
                If Mid(Data, Len(Data), 1) = "'" Or Mid(Data, Len(Data), 1) = Chr(34) Then Data = Mid(Data, 1, Len(Data) - 1)
                Return Data
            Else
                Return ""
            End If

        Catch
            SystemError("StripQuotes", "")
            Return ""
        End Try

    End Function

End Module
