Option Strict Off
Option Explicit On

Partial Public Module Core

    '******************************************************************************************
    'This module contains common utility functions used by other modules.
    '******************************************************************************************
    Public Function ExtractFirstWord(ByVal Data As String) As String

        'Purpose | This function returns the first word in the passed string.

        Dim iPlace As Integer

        Try
            If Data.Length() > 0 Then
                Data = TrimBlanks(Data)

                ' The word ends at the first space after trimming, so "Hello world" gives "Hello".
                ' Tabs do not split words.
                iPlace = InStr(1, Data, " ", CompareMethod.Text)
                If iPlace > 0 Then
                    ExtractFirstWord = Mid(Data, 1, iPlace - 1)
                Else
                    ExtractFirstWord = ""
                End If
            Else
                ExtractFirstWord = ""
            End If

        Catch ex As Exception
            ' Any failure, including null input, gives an empty string.
            SystemError("ExtractFirstWord", "")
            ExtractFirstWord = ""
        End Try
    End Function

    '***************************************************************************************************
    'OKEmailChar
    '
    'Added in 1.1.1.5 Sub-part extraction
    '***************************************************************************************************
    Private Function OKEmailChar(ByVal AC As Short) As Boolean

        Try
            ' Codes 45 to 57 also include 47, the slash. Codes 38, 39, 43, 95, 96 and 126 are & '
            ' + _ ` ~. Any other code falls through and returns False.
            If AC >= 65 And AC <= 90 Then OKEmailChar = True : Exit Function
            'Upp Case
            If AC >= 97 And AC <= 122 Then OKEmailChar = True : Exit Function
            'Lower Case
            If AC >= 45 And AC <= 57 Then OKEmailChar = True : Exit Function
            '0-9 - & .
            If AC = 38 Or AC = 39 Or AC = 96 Or AC = 95 Or AC = 126 Or AC = 43 Then OKEmailChar = True : Exit Function

        Catch ex As Exception
            SystemError("OKEmailChar", "")
        End Try
    End Function

    '***************************************************************************************************
    'BadPDFContentType
    '
    'Added in 1.1.1.5 Sub-part extraction
    'There are some difficulties extracting PDF text
    '***************************************************************************************************
    Public Function BadPDFContentType(ByVal ContentType As String, ByVal CFileName As String) As Boolean

        Dim Extension As String
        Dim iPlace As Short
        Dim Bad As Boolean

        Try
            Extension = ""
            ContentType = ContentType.ToLower.Trim
            If InStr(1, ContentType, "application/pdf", CompareMethod.Binary) > 0 Then Bad = False

            If CFileName.Length > 0 And Not Bad Then
                ' Only a file name ending in ".pdf" returns True; every other path returns False.
                CFileName = CFileName.Trim.ToLower
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "pdf" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("BadPDFContentType", "")
        End Try
    End Function
    '***************************************************************************************************
    'TextContentType
    '
    'Added in 1.1.1.2 Sub-part extraction
    '***************************************************************************************************
    Public Function TextContentType(ByVal ContentType As String, Optional ByVal CFileName As String = "") As Boolean

        Dim Extension As String
        Dim iPlace As Short

        Try
            Extension = ""
            ' A null ContentType throws here, and the catch leaves the result False.
            ContentType = ContentType.ToLower.Trim

            'Odd type. Added in 1.2.0.16
            If InStr(1, ContentType, "text/plain", CompareMethod.Binary) > 0 Or InStr(1, ContentType, "message/delivery-status", CompareMethod.Binary) > 0 Then Return True
            If InStr(1, ContentType, "text/vcard", CompareMethod.Binary) > 0 Then Return True
            If InStr(1, ContentType, "text/calendar", CompareMethod.Binary) > 0 Then Return True
            ' Any type containing "/xml" counts, for example "application/xml" as well as
            ' "text/xml".
            If InStr(1, ContentType, "/xml", CompareMethod.Binary) > 0 Then Return True
            ' The file extension is checked only when the content type did not match. It is the
            ' text after the last dot, and a name without a dot never matches.
            If CFileName.Length > 0 Then
                CFileName = CFileName.ToLower.Trim
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "txt", "xml", "ini", "log" : Return True
                    Case "csv" : Return True
                    Case "bat" : Return True
                    Case "vcf" : Return True
                    Case "ics" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("TextContentType", "")
        End Try
    End Function

    '***************************************************************************************************
    'HTMLContentType
    '
    'Added in 1.1.1.2 Sub-part extraction
    '***************************************************************************************************
    Public Function HTMLContentType(ByVal ContentType As String, Optional ByVal CFileName As String = "") As Boolean

        Dim Extension As String
        Dim iPlace As Short

        Try
            Extension = ""
            ContentType = ContentType.ToLower.Trim

            If InStr(1, ContentType, "text/html", CompareMethod.Binary) > 0 Then Return True

            If CFileName.Length > 0 Then
                CFileName = CFileName.ToLower.Trim
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "htm", "html" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("HTMLContentType", "")
        End Try
    End Function

    '***************************************************************************************************
    'RichTextContentType
    '
    'Added in 1.1.1.2 Sub-part extraction
    '***************************************************************************************************
    Public Function RichTextContentType(ByVal ContentType As String, Optional ByVal CFileName As String = "") As Boolean

        Dim Extension As String
        Dim iPlace As Short

        Try
            Extension = ""
            ContentType = ContentType.ToLower.Trim
            If InStr(1, ContentType, "text/richtext", CompareMethod.Binary) > 0 Then Return True

            If CFileName.Length > 0 Then
                CFileName = CFileName.ToLower.Trim
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "rtf", "rtx" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("RichTextContentType", "")
        End Try
    End Function

    '***************************************************************************************************
    'PDFContentType
    '
    'Added in 3.2 Sub-part extraction
    '***************************************************************************************************
    Public Function PDFContentType(ByVal ContentType As String, Optional ByVal CFileName As String = "") As Boolean

        Dim Extension As String
        Dim iPlace As Short

        Try
            Extension = ""
            ContentType = ContentType.ToLower.Trim
            If InStr(1, ContentType, "application/pdf", CompareMethod.Binary) > 0 Then Return True

            If CFileName.Length > 0 Then
                CFileName = CFileName.ToLower.Trim
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "pdf" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("PDFContentType", "")
        End Try
    End Function

    '***************************************************************************************************
    'WordContentType
    '
    'Added in 3.2 Sub-part extraction
    '***************************************************************************************************
    Public Function WordContentType(ByVal ContentType As String, Optional ByVal CFileName As String = "") As Boolean

        Dim Extension As String
        Dim iPlace As Short

        Try
            Extension = ""
            ContentType = ContentType.ToLower.Trim

            'Word 2003
            If InStr(1, ContentType, "application/msword", CompareMethod.Binary) > 0 Then Return True
            'Word 2007
            If InStr(1, ContentType, "application/vnd.openxmlformats-officedocument.wordprocessingml.document", CompareMethod.Binary) > 0 Then Return True

            If CFileName.Length > 0 Then
                CFileName = CFileName.ToLower.Trim
                iPlace = InStrRev(CFileName, ".", , CompareMethod.Binary)
                If iPlace > 0 Then Extension = Mid(CFileName, iPlace + 1)

                Select Case Extension
                    Case "doc", "docx" : Return True
                End Select
            End If

        Catch ex As Exception
            SystemError("WordContentType", "")
        End Try
    End Function

    '***************************************************************************************************
    'MIMETypeNotSupported
    '   Returns true for mime types that cannot be downloaded and Email2DB cannot interperit
    '
    '19 Feb 2009: Added TNEF message types for refereance purposes
    '***************************************************************************************************
    Public Function MIMETypeNotSupported(ByVal MType As String) As Boolean

        ' A null MType makes Trim fail. Execution then resumes and returns False.
        On Error Resume Next
        MType = MType.Trim.ToLower

        ' The TNEF type can appear anywhere in the string, so parameters that follow it do not
        ' change the result.
        If InStr(1, MType, "application/ms-tnef", CompareMethod.Binary) > 0 Then Return True

    End Function

    '***************************************************************************************************
    'HTMLClean
    '
    'This function strips down the passed HTML to readable text
    '***************************************************************************************************
    Public Function HTMLClean(ByVal strText As String) As String

        Dim iStart As Integer
        Dim iEnd As Integer
        Dim regex As System.Text.RegularExpressions.Regex

        Try

            'Remove line brakes and returns.
            strText = Replace(strText, vbNewLine, " ")
            ' Source line breaks become spaces first, so the only line breaks in the result are
            ' the ones produced from tags below.
            strText = Replace(strText, vbLf, " ")
            strText = Replace(strText, vbCr, " ")

            ' Cell ends become spaces before row ends become new lines, so the cells of one table
            ' row stay on one line.
            strText = Replace(strText, "</td>", " ", , , CompareMethod.Text)

            'Strip down common tag for formating
            'Note that we are replacing with <CRLF> in that the order of the replacements sets order
            '<br>: New line
            '</h1>: New line
            '</h2>: New line
            '</h3>: New line
            '</h4>: New line
            '</dl>: New line
            '</dt>: New line
            '</ol>: New line
            '</ul>: New line
            '</li>: New line
            '<p>: New line
            '</ br>: New line
            '<li>: Dash

            'Note: </td> replaced by a space (see above)

            strText = Replace(strText, "<br>", vbNewLine, , , CompareMethod.Text)

            strText = Replace(strText, "</tr>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</table>", vbNewLine, , , CompareMethod.Text)

            strText = Replace(strText, "</p>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</h1>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</h2>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</h3>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</h4>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</dl>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</dt>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</ol>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</ul>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</li>", vbNewLine, , , CompareMethod.Text)

            strText = Replace(strText, "<p>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "</ br>", vbNewLine, , , CompareMethod.Text)
            strText = Replace(strText, "<li>", "-", , , CompareMethod.Text)


            'Secondly, get rid of all the specific line breaks. Note that due to the previous step
            'we can now simply look for <br ...> blteds and rid of these.

            'Note: These specific blocks may contain non-standard characters that have already been striped

            iStart = InStr(1, strText, "<br ", CompareMethod.Text)
            Do While iStart > 0
                iEnd = InStr(iStart + 1, strText, ">")
                If iEnd > 0 Then
                    ' Replace removes every identical copy of this tag at once. The search then
                    ' restarts from the beginning because the text has shifted.
                    strText = Replace(strText, Mid(strText, iStart, iEnd - iStart + 1), vbNewLine)
                    iStart = InStr(1, strText, "<br ", CompareMethod.Text)
                Else
                    iStart = 0
                End If
            Loop


            'Get rid of the <p> ... blocks
            iStart = InStr(1, strText, "<p ", CompareMethod.Text)
            Do While iStart > 0
                iEnd = InStr(iStart + 1, strText, ">")
                If iEnd > 0 Then
                    strText = Replace(strText, Mid(strText, iStart, iEnd - iStart + 1), vbNewLine)
                    iStart = InStr(1, strText, "<p ", CompareMethod.Text)
                Else
                    iStart = 0
                End If
            Loop

            'Remove common special characters with their text equalists 
            strText = Replace(strText, "&nbsp;", " ", , , CompareMethod.Text)
            strText = Replace(strText, vbTab, " ")

            'Now get rid of all the script blocks. Ensure there are no carriage returns between <script <language>> and </script>
            Dim ScriptStart As Integer
            Dim ScriptEnd As Integer

            ScriptStart = InStr(1, strText, "<script ", CompareMethod.Text)
            If ScriptStart > 0 Then
                Do
                    ' This loop only finds "<script " followed by a space. The search for the next
                    ' block restarts at ScriptStart because the text before it is unchanged.
                    ScriptEnd = InStr(ScriptStart, strText, "</script>", CompareMethod.Text)
                    If ScriptEnd > 0 Then
                        ' The 9 is the length of "</script>", so the closing tag is removed along
                        ' with the block.
                        strText = Mid(strText, 1, ScriptStart - 1) & Mid(strText, ScriptEnd + 9)
                        ScriptStart = InStr(ScriptStart, strText, "<script ", CompareMethod.Text)
                    Else
                        ScriptStart = 0
                    End If
                Loop While ScriptStart <> 0

            End If

            'Remove embedded cascade style sheets (not that often found with emails)
            strText = HTMLRemoveTag(strText, "script")
            strText = HTMLRemoveTag(strText, "style")

            'Regular expression to find all the HTML tags and replace with a space
            'The fact that HTML tags can have multiple parameters makes this a bit complex.
            regex = New System.Text.RegularExpressions.Regex("<[^>]*>", System.Text.RegularExpressions.RegexOptions.Multiline)
            ' Every remaining tag, with any attributes, is replaced by a space rather than
            ' removed, so words on either side of a tag stay apart.
            strText = regex.Replace(strText, " ")

            'Strip down the invisible stuff 
            strText = HTMLRemoveComments(strText)

            strText = RemoveRepeatedBlankLines(strText)
            strText = RemoveWhiteSpace(strText)

            ' Entity decoding runs after all tag removal, so whatever it produces is left as text
            ' by the steps above.
            Return HTMLEntityDecode(strText).Trim

        Catch ex As Exception
            SystemError("HTMLClean", "")
            ' On failure this returns the text as far as it had been changed, not the original
            ' input.
            Return strText
        End Try
    End Function

    '***************************************************************************************************
    'HTMLRemoveTag
    '
    'This function removes the opening tags of the given name.
    '***************************************************************************************************
    Private Function HTMLRemoveTag(ByVal strText As String, ByVal Tag As String) As String

        Dim regex As System.Text.RegularExpressions.Regex
        Try
            ' The tag name is put into the pattern without escaping, so callers pass plain words.
            ' The match is on the prefix, so "<styles" would also be removed.
            regex = New System.Text.RegularExpressions.Regex("<" & Tag & "[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
            Return regex.Replace(strText, "")

        Catch ex As Exception
            ' On any failure the input comes back unchanged.
            Return strText
        End Try
    End Function

    '***************************************************************************************************
    'HTMLRemoveComments
    '
    ' See http://www.w3schools.com/tags/tag_comment.asp
    '
    '***************************************************************************************************
    Private Function HTMLRemoveComments(ByVal strText As String) As String

        Dim CStart As Integer
        Dim CEnd As Integer

        Try
            CStart = InStr(1, strText, "<!--", CompareMethod.Binary)
            If CStart > 0 Then 'Comment start found. Look for endpoint
                Do
                    CEnd = InStr(CStart, strText, "-->", CompareMethod.Binary)
                    If CEnd > 0 Then 'End point found so remove segment
                        ' The 3 is the length of "-->". A comment with no end is left in place,
                        ' and the rest of the text stays as it is.
                        strText = Mid(strText, 1, CStart - 1) & Mid(strText, CEnd + 3)
                        CStart = InStr(CStart, strText, "<!--", CompareMethod.Binary) 'Look for a second comment
                    Else
                        CStart = 0
                    End If
                Loop While CStart <> 0
            End If
            HTMLRemoveComments = strText

        Catch ex As Exception
            SystemError("HTMLRemoveComments", "")
            ' On failure this returns an empty string, not the input. HTMLClean then receives
            ' empty text.
            HTMLRemoveComments = ""
        End Try
    End Function

    '***************************************************************************************************
    'WrapText
    '   This function replaces line breaks with spaces. LineLength defaults to 75.
    '***************************************************************************************************
    Public Function WrapText(ByVal Text As String, Optional ByVal LineLength As Short = 0) As String

        If LineLength = 0 Then LineLength = 75

        'Replace the linefeed chracters with a space per RFC822
        WrapText = Replace(Text, vbCrLf, " ")

    End Function

    '**********************************************************************************************
    'EntityEncode
    '
    'This function scans the data string for non-ASCII chararences and replaces them with with 
    'character references of the form "&#NNN;" where NNN is the character value. The
    'function returns the updated string.
    '**********************************************************************************************
    Public Function EntityEncode(ByRef Data As String) As String

        Dim i As Integer
        Dim c As Integer
        Dim HoldData As Boolean
        Dim EncodedString As System.Text.StringBuilder
        Dim CData As String

        Try
            'PERFORMANCE BOOSTER
            'Don't encode if we don't have to on non-intated strings
            'Added in 1.1.1.1. Previous versions of code just modified the string.
            HoldData = False
            EncodedString = New System.Text.StringBuilder

            For i = 1 To Data.Length
                ' This first pass only decides whether any character is above 128. A string
                ' without one is returned unchanged and no builder work is done.
                If AscW(Mid(Data, i, 1)) > 128 Then HoldData = True : Exit For
            Next

            If HoldData Then
                For i = 1 To Len(Data)
                    CData = Mid(Data, i, 1)
                    c = AscW(CData)
                    ' The test is strictly greater than 128, so character 128 itself is kept as it
                    ' is. For example "é" (233) becomes "&#233;".
                    If c > 128 Then
                        CData = "&#" & c & ";"
                        EncodedString.Append(CData)
                    Else
                        EncodedString.Append(CData)
                    End If
                Next i

                Return EncodedString.ToString
            Else
                Return Data
            End If

        Catch ex As Exception
            SystemError("EntityEncode", "")
            Return ""
        End Try

    End Function

    '***********************************************************************************************
    'EntityDecode
    '
    'This function scans the data string for HTML character references such as &#09X; and replaces
    'them back with the corresponding ASCII/UNICODE character. Only values up to 65535 are
    'supported. The function returns the updated string.
    '***********************************************************************************************
    Public Function EntityDecode(ByRef Data As String) As String
        Dim i As Integer
        Dim z As Integer
        Dim Value As Integer
        Dim EncodedString As System.Text.StringBuilder
        Dim CData As String

        Try
            EncodedString = New System.Text.StringBuilder

            ' With no "&#" present, the input is returned as it is and no builder output is used.
            If InStr(1, Data, "&#", CompareMethod.Binary) = 0 Then
                EntityDecode = Data
            Else
                For i = 1 To Len(Data)
                    CData = Mid(Data, i, 2)
                    If CData = "&#" Then
                        z = InStr(i, Data, ";", CompareMethod.Binary)
                        ' The semicolon must come within seven characters of the "&#", so only
                        ' references of up to five digits are decoded; later semicolons are
                        ' ignored.
                        If z > 0 And (z - i) < 8 Then
                            ' ChrW accepts values only up to 65535. A larger number throws, and
                            ' the catch below makes the whole result an empty string.
                            Value = Val(Mid(Data, i + 2, z - 2 - i))
                            If Value > 0 Then
                                EncodedString.Append(ChrW(Value))
                                ' Setting i to the semicolon's position lets Next step past the
                                ' whole reference. For example "&#233;" at i = 1 gives z = 6,
                                ' Val("233") and ChrW(233), and scanning resumes at position 7.
                                i = z
                            End If
                        End If
                    Else
                        ' Only the first of the two characters read is copied, so the scan
                        ' advances one character at a time.
                        EncodedString.Append(Left(CData, 1))
                    End If
                Next i

                EntityDecode = EncodedString.ToString
            End If

        Catch ex As Exception
            SystemError("EntityDecode", "")
            EntityDecode = ""
        End Try
    End Function

    '******************************************************************************************************
    'GetMXRecord
    '
    'Purpose: This function looks up the e-mail servers at the nominated domain.
    '******************************************************************************************************
    Public Function GetMXRecord(ByVal Address As String) As String
        Dim i As Short
        Dim IP_NO As String
        Dim sb As Chilkat.MailMan

        Try
            Address = Trim(Address)

            'Extract the FQDN from the e-mail address
            i = InStr(1, Address, "@", CompareMethod.Binary)
            If i > 0 Then
                i = InStrRev(Address, "<", i - 1, CompareMethod.Binary)
                If i > 0 Then Address = Mid(Address, i + 1)
                If Mid(Address, Len(Address), 1) = ">" Then
                    Address = Mid(Address, 1, Len(Address) - 1)
                End If
            End If

            ' The whole address, not just the domain, goes to MxLookup. It must be longer than six
            ' characters and have its "@" at position three or later, or an empty string is
            ' returned.
            If Len(Address) > 6 Then
                If InStr(1, Address, "@", CompareMethod.Binary) > 2 Then

                    ' MX Record
                    sb = New Chilkat.MailMan
                    sb.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                    IP_NO = sb.MxLookup(Address)
                Else
                    IP_NO = ""
                End If
            Else
                IP_NO = ""
            End If

            Return IP_NO

        Catch ex As Exception
            SystemError("FCN.GetMXRecord", "")
            Return ""
        End Try
    End Function

    '******************************************************************************************************
    'NotLocalIPAddress
    '
    'This function does not return if the IP address is in the range required. It simply indicates if the
    'string pass can be an address or not. This is a simply test.
    '******************************************************************************************************
    Public Function NotLocalIPAddress(ByVal IP As String) As Boolean
        On Error Resume Next

        If Len(IP) = 0 Then Exit Function

        ' The match is on the leading text only; the address is not parsed. Empty input and these
        ' prefixes return False, and anything else returns True.
        If Mid(IP, 1, 7) = "192.168" Then Exit Function
        If Mid(IP, 1, 5) = "127.0" Then Exit Function
        If Mid(IP, 1, 3) = "10." Then Exit Function
        ' Only the "172.16." prefix is tested in this block.
        If Mid(IP, 1, 7) = "172.16." Then Exit Function
        Return True
    End Function

    '******************************************************************************************************
    'ISIPAddress
    '
    'This function "makes sure" that the passed string is an IP address. mail.host.example is NOT one.
    'This is a strict test
    '******************************************************************************************************
    Public Function ISIPAddress(ByVal HostName As String) As Boolean
        Dim Parts() As String
        Dim i As Short

        Try
            If Mid(HostName, 1, 1) = "[" Then
                Exit Function
            Else
                Parts = Split(HostName, ".")
                ' There must be exactly four dot-separated parts.
                If UBound(Parts) = 3 Then
                    ISIPAddress = True
                    For i = 0 To UBound(Parts)
                        ' Val reads only leading digits, so a part such as "1a" counts as 1. A
                        ' part whose value is zero, including a non-numeric part, makes the result
                        ' False.
                        If Val(Parts(i)) = 0 Or Val(Parts(i)) > 255 Then ISIPAddress = False
                    Next i
                End If
            End If
        Catch
            ISIPAddress = False
        End Try
    End Function

End Module
