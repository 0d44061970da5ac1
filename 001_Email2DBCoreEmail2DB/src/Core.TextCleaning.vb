' Cleans, trims and inspects strings for the rest of the program: normalizing identifiers and
' whitespace, removing or collapsing blank lines, trimming end characters, converting between
' <CR>/<LF>/<TAB> tokens and real control characters or regex escapes, reducing connection strings
' to a short label, and pulling email addresses, IP addresses and URLs out of free text. The
' functions stand alone, except that TrimFirst relies on IsControl and FromConnectionString runs
' TrimBlanks first. Positions use the 1-based Mid and InStr of Microsoft.VisualBasic throughout.
' Several functions take their input ByRef and assign to it, so the caller's variable changes as
' well as the returned value. Most catch exceptions, report them through SystemError with the
' function's name, and return the input as it stood at that point.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Module Core

    '----------------------------------------------------------------------------
    Public Function CleanUID(ByRef Data As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Clean up Email Unique Identifier
        '   Inputs:     Data = Email Unique Identifier
        '   Returns:    Cleaned up Email Unique Identifier
        '----------------------------------------------------------------------------
        Try
            ' Encoded spaces and double quotes both become spaces, and apostrophes are dropped,
            ' before the character filter runs.
            Data = Replace(Data, "%20", " ")
            Data = Replace(Data, "%22", " ")
            Data = Replace(Data, "'", "")
            Dim Code As Short
            Dim I As Integer
            ' Max is read once, which holds because the Mid statement replaces one character with
            ' one, so the length never changes inside the loop.
            Dim Max As Integer = Data.Length
            ' Keeps codes 48 to 122 except 58 to 64 and 92 to 96, and writes a space over every
            ' other character in place; for example "<ab.c@d>" becomes " ab c d ", then "ab c d"
            ' after trimming.
            For I = 1 To Max
                Code = Asc(Mid(Data, I, 1))
                If Code < Asc("0") Or Code > Asc("z") Then
                    Mid(Data, I, 1) = " "
                ElseIf Code >= Asc(":") And Code <= Asc("@") Then
                    Mid(Data, I, 1) = " "
                ElseIf Code >= Asc("\") And Code <= Asc("`") Then
                    Mid(Data, I, 1) = " "
                End If
            Next
            Data = Data.Trim
            ' Keeps the last 200 characters rather than the first, so a 250-character value loses
            ' its first 50.
            If Data.Length > 200 Then
                Data = Right(Data, 200)
            End If
            Return Data
        Catch ex As Exception
            ' Because Data is ByRef, the caller's variable already holds whatever partial cleaning
            ' was done before the failure.
            SystemError("CleanUID", "")
            Return Data
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function ContainsNoneBlank(ByRef Data As String) As Boolean
        '----------------------------------------------------------------------------------------------------------------
        '   Purpose:    Check if any characters other than spaces
        '   Inputs:     String to check
        '   Returns:    TRUE if a non-blank character
        '----------------------------------------------------------------------------------------------------------------
        Try
            Dim I As Integer
            ' The first character with a code above 32 ends the scan with True; an empty string,
            ' or one made only of spaces and control characters, falls through to the Boolean
            ' default False.
            For I = 1 To Data.Length
                If Asc(Mid(Data, I, 1)) > 32 Then
                    Return True
                End If
            Next
        Catch ex As Exception
            ' A failure, such as Data being Nothing, counts as containing a non-blank character.
            Return True
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function ContainsNoneAlphaNumeric(ByRef Data As String) As Boolean
        '----------------------------------------------------------------------------------------------------------------
        '   Purpose:    Check if any characters other than number, letters, _
        '   Inputs:     String to check
        '   Returns:    TRUE if none alpha numeric found
        '----------------------------------------------------------------------------------------------------------------
        Try
            Dim I As Integer
            Dim Code As Short
            Dim OK As Boolean
            ' An empty string skips the loop and returns the default False.
            For I = 1 To Data.Length
                OK = False
                Code = Asc(Mid(Data, I, 1))
                ' Accepts ASCII digits, upper and lower case letters and underscore; the first
                ' other character returns True, so "ab_1" gives False and "ab-1" gives True at the
                ' hyphen.
                Select Case Code
                    Case 48 To 57 : OK = True
                    Case 65 To 90 : OK = True
                    Case 97 To 122 : OK = True
                    Case 95 : OK = True
                End Select
                If Not OK Then
                    Return True
                End If
            Next
        Catch ex As Exception
            ' A failure is treated the same as finding a disallowed character.
            Return True
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function RemoveWhiteSpace(ByRef strData As String) As String
        '----------------------------------------------------------------------------------------------------------------
        '   Purpose:    Remove any double spaces
        '   Inputs:     Text to remove white spaces
        '   Returns:    No white spaces
        '----------------------------------------------------------------------------------------------------------------
        Try
            Dim intPos As Integer
            ' Replace works on non-overlapping pairs, so one pass only shortens a run of spaces;
            ' the loop repeats until no pair remains, e.g. six spaces become three, then two, then
            ' one. Only the space character is affected, and the result is also written back to
            ' the caller's variable.
            Do
                intPos = InStr(1, strData, "  ")
                If intPos > 0 Then
                    strData = Replace(strData, "  ", " ")
                End If
                intPos = InStr(1, strData, "  ")
            Loop Until intPos = 0
            Return strData
        Catch ex As Exception
            SystemError("RemoveWhiteSpace", "")
            Return strData
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function RemoveBlankLines(ByRef Text As String) As String
        '----------------------------------------------------------------------------------------------------------------
        '   Purpose:    Remove any lines containing only white space
        '   Inputs:     Text to remove blank lines from
        '   Returns:    Text with blank lines Removed
        '----------------------------------------------------------------------------------------------------------------
        Try
            Dim SaveText As New StringBuilder
            ' Splits only on CRLF pairs; any lone CR or LF left inside a line becomes a space, so
            ' the rebuilt text contains only CRLF line breaks.
            Dim strData() As String = Split(Text, vbCrLf)
            Dim intPos As Integer
            For intPos = 0 To UBound(strData)
                strData(intPos) = Replace(strData(intPos), vbCr, " ")
                strData(intPos) = Replace(strData(intPos), vbLf, " ")
                ' A line holding nothing but a single "<" or ">" counts as blank and is dropped.
                If strData(intPos).Trim = "<" Or strData(intPos).Trim = ">" Then strData(intPos) = ""
                ' Each kept line is trimmed and followed by CRLF, so non-empty output always ends
                ' with CRLF, and all-blank input yields an empty string.
                If strData(intPos).Trim.Length > 0 Then
                    SaveText.Append(strData(intPos).Trim & vbCrLf)
                End If
            Next
            Return SaveText.ToString
        Catch ex As Exception
            SystemError("RemoveBlankLines", "")
            ' On failure the original text is returned unchanged.
            Return Text
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function RemoveRepeatedBlankLines(ByRef Text As String) As String
        '----------------------------------------------------------------------------------------------------------------
        '   Purpose:    Remove any repeated blank lines
        '   Inputs:     Text to remove blank lines from
        '   Returns:    Text with blank lines Removed
        '----------------------------------------------------------------------------------------------------------------
        Try
            Dim SaveText As New StringBuilder
            Dim strData() As String = Split(Text, vbCrLf)
            Dim intPos As Integer
            For intPos = 0 To UBound(strData)
                ' VB Trim strips only spaces from each line, and rejoining appends CRLF after
                ' every line, including the last.
                SaveText.Append(Trim(strData(intPos)) & vbCrLf)
            Next
            Text = SaveText.ToString
            ' Three CRLFs in a row mean at least one empty line; collapsing them to two leaves at
            ' most one blank line between text lines, e.g. "a" + 4 CRLF + "b" shrinks to "a" + 3
            ' CRLF, then to "a" CRLF CRLF "b" CRLF.
            Dim strLookFor As String = vbCrLf & vbCrLf & vbCrLf
            Do
                intPos = InStr(1, Text, strLookFor)
                If intPos > 0 Then
                    Text = Replace(Text, strLookFor, vbCrLf & vbCrLf)
                End If
                intPos = InStr(1, Text, strLookFor)
            Loop Until intPos = 0
            ' Empty input splits into one empty line and is rebuilt as a lone CRLF, which is
            ' turned back into an empty string here; the caller's variable receives the same
            ' result through ByRef.
            If Text = vbCrLf Then
                Text = ""
            End If
            Return Text
        Catch ex As Exception
            SystemError("RemoveRepeatedBlankLines", "")
            Return Text
        End Try
    End Function

    '----------------------------------------------------------------------------------------------------------------
    Public Function TrimBlanks(ByRef strData As String) As String
        '----------------------------------------------------------------------------------------------------------------
        '   TrimBlanks Function trims Tabs to Spaces, CR/LF to Spaces, HTML space to Null and extra Spaces
        '   Inputs:     String
        '   Returns:    The string trimmed of unwanted characters
        '----------------------------------------------------------------------------------------------------------------
        Try
            If InStr(1, strData, vbTab) > 0 Then
                strData = Replace(strData, vbTab, " ")
            End If
            ' CRLF pairs become one space each, and then any lone LF or CR is removed with no
            ' space, so "a" CR LF "b" becomes "a b" but "a" LF "b" becomes "ab".
            If InStr(1, strData, vbCr) > 0 Or InStr(1, strData, vbLf) > 0 Then
                strData = Replace(strData, vbCrLf, " ")
                strData = Replace(strData, vbLf, "")
                strData = Replace(strData, vbCr, "")
            End If
            ' Chr(160) is removed outright rather than turned into a space.
            If InStr(1, strData, Chr(160)) > 0 Then
                strData = Replace(strData, Chr(160), "")
            End If
            ' String.Trim removes only leading and trailing whitespace; runs of spaces inside the
            ' text are kept.
            strData = strData.Trim
            Return strData
        Catch ex As Exception
            SystemError("TrimBlanks", "")
            Return strData
        End Try
    End Function

    '----------------------------------------------------------------------------
    Public Function TrimEndCharacter(ByVal Text As String, Optional ByVal NumChars As Short = 0) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Remove the last NumChars characters
        '   Inputs:     Text to trim, Characters to trim (defaults to 1)
        '   Returns:    Text trimmed
        '----------------------------------------------------------------------------
        On Error Resume Next
        ' A zero or negative count means one character, and a count beyond the length is capped,
        ' so "abc" with 5 returns "" and "abc" with 2 returns "a".
        If NumChars <= 0 Then NumChars = 1
        If NumChars > Len(Text) Then NumChars = Len(Text)
        If Not (Len(Text) < NumChars) Then
            Text = Mid(Text, 1, Len(Text) - NumChars)
        End If
        Return Text
    End Function

    '----------------------------------------------------------------------------
    Public Function TrimEndCharIf(ByVal Text As String, ByVal IfCharIs As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Remove the last char only if it is equal to IfCharIs parameter
        '   Inputs:     Text to trim, Charactor to trim
        '   Returns:    Text trimmed
        '----------------------------------------------------------------------------
        Try
            If Text.Length > 0 Then
                ' Compares only the final character with IfCharIs and removes at most one, so
                ' "a//" with "/" gives "a/".
                If Mid(Text, Text.Length, 1) = IfCharIs Then
                    Text = Mid(Text, 1, Text.Length - 1)
                End If
            End If
            Return Text
        Catch ex As Exception
            SystemError("TrimEndCharIf", "")
            Return Text
        End Try
    End Function


    '----------------------------------------------------------------------------
    Public Function TrimFirst(ByVal strData As String, ByRef Trimmed As Integer) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Trim blanks from start of string
        '   Inputs:     Text to trim, Number of character trimmed
        '   Returns:    Text trimmed
        '----------------------------------------------------------------------------
        Try
            ' Removes leading tabs, spaces and Chr(160) one at a time, adding one to Trimmed for
            ' each. Trimmed is ByRef and is added to, not reset, so the caller must start it at
            ' zero to get a count, e.g. "  x" from 0 gives "x" and Trimmed 2.
            If IsControl(Left(strData, 1)) Then
                Do
                    strData = Mid(strData, 2)
                    Trimmed = Trimmed + 1
                Loop Until Not IsControl(Left(strData, 1))
            End If
            Return strData
        Catch ex As Exception
            SystemError("TrimFirst", "")
            Return strData
        End Try
    End Function

    '----------------------------------------------------------------------------
    Public Function IsControl(ByVal strChar As String) As Boolean
        '----------------------------------------------------------------------------
        '   Purpose:    Check if string is a control character
        '   Inputs:     String to check
        '   Returns:    True if character is a tab, space or non-breaking space
        '----------------------------------------------------------------------------
        On Error Resume Next
        ' Only the first character's code is tested; 9, 32 and 160 return True, and anything else
        ' leaves the function's default False.
        Select Case Asc(strChar)
            Case 9, 32, 160 : Return True
            Case Else
        End Select
    End Function


    '----------------------------------------------------------------------------
    Public Function CRLFReplace(ByVal strData As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Replace all CRLF characters in a string with
        '               <CR>, <LF>, <CRLF>, <TAB> and user defined variables
        '   Inputs:     Text to replace
        '   Returns:    Text with replaced elements
        '----------------------------------------------------------------------------
        On Error Resume Next
        ' Literal backslash sequences are turned into tokens first. The two-character "\n\r" is
        ' checked before the single ones, so it becomes one <CRLF> instead of <LF><CR>.
        strData = Replace(strData, "\n\r", "<CRLF>")
        strData = Replace(strData, "\r", "<CR>")
        strData = Replace(strData, "\n", "<LF>")
        strData = Replace(strData, "\t", "<TAB>")
        ' All tokens, whether typed by the user or produced above, are then swapped for real
        ' characters; <TAB> becomes Chr(9) and <ESC> becomes Chr(27).
        strData = Replace(strData, "<TAB>", vbTab)
        strData = Replace(strData, "<ESC>", Chr(27))
        ' Replacing <CR> before <CRLF> causes no clash, because the text "<CRLF>" does not contain
        ' "<CR>".
        strData = Replace(strData, "<CR>", vbCr)
        strData = Replace(strData, "<LF>", vbLf)
        strData = Replace(strData, "<CRLF>", vbCrLf)
        Return strData
    End Function

    ''' <summary>
    ''' Turns token text into regular-expression source, the reverse direction of CRLFReplace.
    ''' Tokens become the escapes \r, \n and \t, and ^ $ . ? * + [ ] each get a backslash so they
    ''' match literally, e.g. "v1.0*&lt;CR&gt;" becomes "v1\.0\*\r".
    ''' </summary>
    Public Function PreparePattern(ByVal strPattern As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Change <CR>, <LF> etc. to \r, \n ...
        '   Inputs:     Pattern string
        '   Returns:    Prepared formatted string
        '----------------------------------------------------------------------------
        On Error Resume Next
        strPattern = Replace(strPattern, "<CR>", "\r")
        strPattern = Replace(strPattern, "<LF>", "\n")
        strPattern = Replace(strPattern, "<TAB>", "\t")
        strPattern = Replace(strPattern, "<CRLF>", "\r\n")
        ' Escaping runs after the token step, and backslash is not in this list, so the \r, \n and
        ' \t just written stay intact as escapes.
        strPattern = Replace(strPattern, "^", "\^")
        strPattern = Replace(strPattern, "$", "\$")
        strPattern = Replace(strPattern, ".", "\.")
        strPattern = Replace(strPattern, "?", "\?")
        strPattern = Replace(strPattern, "*", "\*")
        strPattern = Replace(strPattern, "+", "\+")
        strPattern = Replace(strPattern, "[", "\[")
        strPattern = Replace(strPattern, "]", "\]")
        Return strPattern
    End Function

    '-------------------------------------------------------------------------------------------
    Public Function GetLastChar(ByRef Data As String) As String
        '-------------------------------------------------------------------------------------------
        '   Purpose:    Get the last Charactor
        '   Inputs:     Data to process
        '   Returns:    Only last charactor
        '-------------------------------------------------------------------------------------------
        Try
            ' Both branches return the final character: a one-character string returns itself, and
            ' an empty string returns "".
            If Data.Length > 1 Then
                Return Mid(Data, Data.Length, 1)
            ElseIf Data.Length > 0 Then
                Return Mid(Data, 1, 1)
            End If
            Return ""
        Catch ex As Exception
            SystemError("GetLastChar", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a ";"-separated connection string into a short label. When both a server key and a
    ''' database key are present it returns "catalog@source"; otherwise it returns the remaining
    ''' key=value pairs joined by "&amp;". Spaces become underscores in either case.
    ''' </summary>
    Public Function FromConnectionString(ByVal ConnectionString As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Covert connection string in ADO style to a SQL style
        '   Inputs:     ADO style connection string
        '   Returns:    SQL style connection string
        '----------------------------------------------------------------------------
        Try
            Dim i As Short
            Dim strTmp As String
            Dim pos As Short
            Dim indx As String
            Dim val As String
            Dim SQLConnection As String = ""
            Dim Source As String = ""
            Dim Catalog As String = ""
            ConnectionString = TrimBlanks(ConnectionString)
            '   Replace the ;s with &s
            Dim strData() As String = Split(ConnectionString, ";")
            For i = 0 To UBound(strData)
                If strData(i).Length > 0 Then
                    strTmp = strData(i).ToLower
                    ' A segment is blanked and skipped when its lower-cased text contains
                    ' password, security, username or user id anywhere.
                    If InStr(1, strTmp, "password") > 0 Or InStr(1, strTmp, "security") > 0 Or InStr(1, strTmp, "username") > 0 Or InStr(1, strTmp, "user id") > 0 Then
                        strData(i) = ""
                    End If
                    If strData(i).Length > 0 Then
                        pos = InStr(1, strData(i), "=")
                        If pos > 0 Then
                            ' The key is lower-cased for matching but not trimmed, while the value
                            ' keeps its case; for a repeated key, the last one wins.
                            indx = Mid(strData(i), 1, pos - 1).ToLower
                            val = Mid(strData(i), pos + 1)
                            Select Case indx
                                Case "data source", "server" : Source = val
                                Case "initial catalog", "database" : Catalog = val
                            End Select
                        End If
                        SQLConnection = SQLConnection & strData(i) & "&"
                    End If
                End If
            Next i
            ' For example, "Server=db1;Database=Mail Store;Password=x" yields "Mail_Store@db1".
            If Source.Length > 0 And Catalog.Length > 0 Then
                Return Replace(Catalog & "@" & Source, " ", "_")
            End If
            '   Remove last &
            If SQLConnection.Length > 0 Then
                ' Drops the "&" added after the last kept segment, so "Provider=P;Data Source=my
                ' pc" with no catalog gives "Provider=P&Data_Source=my_pc".
                SQLConnection = Mid(SQLConnection, 1, SQLConnection.Length - 1)
            Else
                SQLConnection = Replace(ConnectionString, ";", "&")
            End If
            Return Replace(SQLConnection, " ", "_")
        Catch
            ' Any failure returns the connection string as trimmed so far.
            Return ConnectionString
        End Try
    End Function

    ''' <summary>
    ''' Adds AppendChar unless Data already ends with it, and returns an empty Data unchanged rather
    ''' than as AppendChar alone, e.g. "C:\Mail" with "\" gives "C:\Mail\".
    ''' </summary>
    Public Function AppendToEndIfCharMissing(ByVal Data As String, ByVal AppendChar As String) As String
        '   Purpose:    Add an ending "/" if missing from FolderName
        '   Inputs:     Folder Name
        '   Returns:    Folder Name + "/" is a "/" is not the last character
        '----------------------------------------------------------------------------
        Try
            If Data.Length > 0 Then
                If Microsoft.VisualBasic.Right(Data, 1) = AppendChar Then
                Else
                    Data = Data & AppendChar
                End If
            End If
            Return Data
        Catch ex As Exception
            Return Data
        End Try
    End Function

    '----------------------------------------------------------------------------
    Public Function RemoveEndCharIfPresent(ByVal Data As String, ByVal EndChar As String) As String
        '   Purpose:    Strip Ending character
        '   Inputs:     Text, Character to strip
        '   Returns:    Text without the ending character if it was present
        '----------------------------------------------------------------------------
        Try
            ' Only one trailing character is compared and removed, so "a//" with "/" gives "a/".
            If Data.Length > 0 Then
                If Microsoft.VisualBasic.Right(Data, 1) = EndChar Then
                    Data = Mid(Data, 1, Len(Data) - 1)
                End If
            End If
            Return Data
        Catch ex As Exception
            Return Data
        End Try
    End Function

    '----------------------------------------------------------------------------
    Function RemovePercents(ByVal Var As String) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Strip the % from the start and end of the variable
        '   Inputs:     Mail Variable (Like %Text%)
        '   Returns:    Variable name Ex: Text
        '----------------------------------------------------------------------------
        On Error Resume Next
        ' Strips at most one "%" from each end, so both "%Text%" and "Text%" give "Text".
        If Var.Length = 0 Then Return ""
        If Mid(Var, 1, 1) = "%" Then
            Var = Mid(Var, 2)
        End If
        If Mid(Var, Var.Length, 1) = "%" Then
            Var = Mid(Var, 1, Var.Length - 1)
        End If
        Return Var
    End Function

    '----------------------------------------------------------------------------
    Public Function ExtractEmailAddress(ByRef Data As String, Optional ByRef All As Boolean = False) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Extract a valid email address from a string
        '   Inputs:     Data to check
        '   Returns:    Valid email address
        '----------------------------------------------------------------------------
        Try
            Dim Count As Short
            Dim AtPos As Short
            Dim email As String = ""
            Dim Startpos As Short
            Dim bOK As Boolean
            Dim [Char] As Short
            Dim AllEmail As String = ""
            '----------------------------------------------------------------------------
            Startpos = InStr(1, Data, "<")
            If Startpos = 0 Then Startpos = 1
            AtPos = InStr(Startpos, Data, "@")
            If AtPos > 0 Then
                Do
                    ' Pos1 walks left and Pos2 walks right from the "@" while OKEmailChar accepts
                    ' the character. Each stops at the first rejected character or at the edge of
                    ' the text (0 or Length+1).
                    Dim Pos1 As Integer = AtPos - 1
                    Dim Pos2 As Integer = AtPos + 1
                    '   Find Start of Email Address
                    Do
                        [Char] = Asc(Mid(Data, Pos1, 1))
                        bOK = OKEmailChar([Char])
                        If bOK Then Pos1 = Pos1 - 1
                    Loop Until Pos1 = 0 Or Not bOK
                    '   Find End of Email Address
                    Do
                        [Char] = Asc(Mid(Data, Pos2, 1))
                        bOK = OKEmailChar([Char])
                        If bOK Then Pos2 = Pos2 + 1
                    Loop Until Pos2 = Data.Length + 1 Or Not bOK
                    ' Both bounds end one step outside the accepted run, hence the +1 and -1. If
                    ' the run spans positions 2 to 9 around an "@" at 5, Pos1 ends at 1, Pos2 at
                    ' 10, and Mid takes 8 characters from position 2.
                    email = Mid(Data, Pos1 + 1, Pos2 - Pos1 - 1)
                    If All Then
                        ' The list grows only when the address text does not already occur in it,
                        ' compared without regard to case.
                        If InStr(1, AllEmail, email, CompareMethod.Text) = 0 Then
                            AllEmail = AllEmail & email & ","
                        End If
                        ' The next search resumes after this address, again from the next "<" if
                        ' one exists, so an "@" lying between here and that "<" is passed over.
                        Startpos = InStr(Pos2 + 1, Data, "<")
                        If Startpos = 0 Then Startpos = Pos2 + 1
                        AtPos = InStr(Startpos, Data, "@")
                    End If
                    ' The counter caps the loop at 5001 passes; in single-address mode, the loop
                    ' ends after the first pass.
                    Count = Count + 1
                    '   Limit Count to maximum of 5000 pass through this find loop
                Loop Until Not All Or AtPos = 0 Or Count > 5000
            End If
            If All Then
                If AllEmail.Length > 0 Then
                    ' Drops the trailing comma from the comma-separated list.
                    Return Mid(AllEmail, 1, AllEmail.Length - 1)
                Else
                    Return ""
                End If
            End If
            Return email
        Catch ex As Exception
            SystemError("ExtractEmailAddress", "")
            Return ""
        End Try

    End Function

    '----------------------------------------------------------------------------
    Public Function ExtractIPAddress(ByRef Data As String, Optional ByRef NotLocal As Boolean = False) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Extract a valid IP address from a string
        '   Inputs:     Data to check, True is not PCNT or Private IP
        '   Returns:    Valid IP address
        '----------------------------------------------------------------------------
        Try
            Dim ipPattern As New Regex("\b((25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b")
            Dim ipMatch As Match
            For Each ipMatch In ipPattern.Matches(Data)
                ' Without NotLocal, the first match wins. With it, matches are skipped while
                ' ISLocalIPAddress accepts them, and "" is returned if every match is skipped.
                If Not NotLocal Then Return ipMatch.Value
                If Not ISLocalIPAddress(ipMatch.Value) Then Return ipMatch.Value
            Next
            Return ""
        Catch ex As Exception
            SystemError("ExtractIPAddress", "")
            Return ""
        End Try
    End Function


    '----------------------------------------------------------------------------
    Public Function ExtractURL(ByRef Data As String, Optional ByVal All As Boolean = False) As String
        '----------------------------------------------------------------------------
        '   Purpose:    Extract a valid URL from a string
        '   Inputs:     Data to check, True to return all URLs found
        '   Returns:    Valid URL address
        '----------------------------------------------------------------------------
        Try
            Dim url As String = ""
            Dim AllURL As String = ""
            ' The earliest of the three link starts is taken.
            Dim pos1 As Integer = InStr(1, Data, "http://", CompareMethod.Text)
            Dim Start As Short = 7
            Dim pos As Integer = InStr(1, Data, "https://", CompareMethod.Text)
            If pos > 0 And (pos1 = 0 Or pos < pos1) Then pos1 = pos : Start = 8
            pos = InStr(1, Data, "www.", CompareMethod.Text)
            If pos > 0 And (pos1 = 0 Or pos < pos1) Then pos1 = pos : Start = 4
            Dim Count As Short
            If pos1 > 0 Then
                Do
                    Dim pos2 As Integer
                    ' Scans forward until NoneAlphaNumericChar returns True. If no such character
                    ' is found, the For loop leaves pos2 at Length+1 and the URL runs to the end
                    ' of the text.
                    For pos2 = pos1 + Start To Data.Length
                        If NoneAlphaNumericChar(Asc(Mid(Data, pos2, 1))) Then
                            Exit For
                        End If
                    Next
                    If pos2 = 0 Then pos2 = Data.Length
                    ' pos2 is the first stopping character, so the URL runs from pos1 to just
                    ' before it; pos1 5 and pos2 20 give 15 characters.
                    url = Mid(Data, pos1, pos2 - pos1)
                    ' Only one trailing slash is removed.
                    If Mid(url, url.Length, 1) = "/" Then url = Mid(url, 1, url.Length - 1)
                    If All Then
                        If InStr(1, AllURL, url, CompareMethod.Text) = 0 Then
                            AllURL = AllURL & url & ","
                        End If
                        Start = 7
                        ' The next search starts at pos2 and resets Start before looking again for
                        ' the earliest of the three prefixes.
                        pos1 = InStr(pos2, Data, "http://", CompareMethod.Text)
                        pos = InStr(pos2, Data, "https://", CompareMethod.Text)
                        If pos > 0 And (pos1 = 0 Or pos < pos1) Then pos1 = pos : Start = 8
                        pos = InStr(pos2, Data, "www.", CompareMethod.Text)
                        If pos > 0 And (pos1 = 0 Or pos < pos1) Then pos1 = pos : Start = 4
                    End If
                    ' Caps the loop at 5001 passes, the same limit as ExtractEmailAddress; in
                    ' single mode, one pass ends it.
                    Count = Count + 1
                    '   Limit Count to maximum of 5000 pass through this find loop
                Loop Until pos1 = 0 Or Not All Or Count > 5000
            End If
            If All Then
                If AllURL.Length > 0 Then
                    ' Drops the trailing comma from the list of URLs.
                    Return Mid(AllURL, 1, Len(AllURL) - 1)
                Else
                    Return ""
                End If
            End If
            Return url
        Catch ex As Exception
            SystemError("ExtractURL", "")
            Return ""
        End Try
    End Function

End Module
