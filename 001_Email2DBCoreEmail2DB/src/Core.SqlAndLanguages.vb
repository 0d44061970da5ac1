' Gathers string helpers used elsewhere in the Core module: it flattens a Chilkat email's
' recipients into one comma list, builds quoted SQL string literals for a numbered dialect,
' classifies character codes and IP address strings, and maps language names to short codes and
' back. FormatSQLFieldValue hands each line break or tab to SQLControlReplace, which calls
' SQLControlChar to get the dialect's character expression, so the same Dialect number passes
' through all three. MailToList and FormatSQLFieldValue report failures through SystemError and
' return an empty string, while most other functions run under On Error Resume Next.
Imports Chilkat

Partial Public Module Core

    ''' <summary>
    ''' Collects recipients in a fixed order: all To addresses, then CC, then Bcc, each followed by
    ''' a comma. For example, To a and b with CC c builds "a,b,c," and returns "a,b,c". EML is
    ''' passed ByRef but is only read.
    ''' </summary>
    Public Function MailToList(ByRef EML As Chilkat.Email) As String
        Try
            Dim i As Integer, MailList As String = ""
            For i = 0 To EML.NumTo - 1
                MailList += EML.GetToAddr(i) & ","
            Next

            If EML.NumCC > 0 Then
                For i = 0 To EML.NumCC - 1
                    MailList += EML.GetCcAddr(i) & ","
                Next
            End If

            If EML.NumBcc > 0 Then
                For i = 0 To EML.NumBcc - 1
                    MailList += EML.GetBccAddr(i) & ","
                Next
            End If

            ' Drops the single trailing comma. When the message has no recipients at all, the
            ' empty string is returned rather than passing a length of -1 to Mid.
            If MailList.Length > 0 Then
                MailToList = Mid(MailList, 1, Len(MailList) - 1)
            Else
                MailToList = ""
            End If
        Catch
            ' Any exception from the Chilkat calls is reported under this function's name, and the
            ' caller gets an empty list, the same value as for a message with no recipients.
            SystemError("MailToList", "")
            MailToList = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns one comma-separated string of zone names for callers to split. Entries are appended
    ''' in the order written, and a name can appear more than once.
    ''' </summary>
    Public Function TimeZones() As String
        On Error Resume Next
        TimeZones = "GMT,"
        TimeZones += "Eastern,"
        TimeZones += "Central,"
        TimeZones += "Mountain,"
        TimeZones += "Pacific,"
        TimeZones += "London,"
        TimeZones += "Abu Dhabi,"
        TimeZones += "Adelaide,"
        TimeZones += "Alaska,"
        TimeZones += "Almaty,"
        TimeZones += "Arab,"
        TimeZones += "Arizona,"
        TimeZones += "Athens,"
        TimeZones += "Atlantic Canada,"
        TimeZones += "Azores,"
        TimeZones += "Baghdad,"
        TimeZones += "Bangkok,"
        TimeZones += "Beijing,"
        TimeZones += "Berlin,"
        TimeZones += "Bogota,"
        TimeZones += "Bombay,"
        TimeZones += "Brazilia,"
        TimeZones += "Brisbane,"
        TimeZones += "Buenos Aires,"
        TimeZones += "Cairo,"
        TimeZones += "Cape Verde,"
        TimeZones += "Caracas,"
        TimeZones += "Caucasus,"
        TimeZones += "Central,"
        TimeZones += "Central America,"
        TimeZones += "Mexico City,"
        TimeZones += "West Central Africa,"
        TimeZones += "Darwin,"
        TimeZones += "Dhaka,"
        TimeZones += "East Africa,"
        TimeZones += "Eastern,"
        TimeZones += "Eastern Europe,"
        TimeZones += "Ekaterinburg,"
        TimeZones += "Eniwetok,"
        TimeZones += "Fiji,"
        TimeZones += "Greenland,"
        TimeZones += "Guam,"
        TimeZones += "Harare,"
        TimeZones += "Hawaii,"
        TimeZones += "Helsinki,"
        TimeZones += "Hobart,"
        TimeZones += "Hong Kong,"
        TimeZones += "Indiana,"
        TimeZones += "Irkutsk,"
        TimeZones += "Islamabad,"
        TimeZones += "Israel,"
        TimeZones += "Kabul,"
        TimeZones += "Krasnoyarsk,"
        TimeZones += "Lisbon,"
        TimeZones += "London,"
        TimeZones += "Mexico City,"
        TimeZones += "Magadan,"
        TimeZones += "Mid Atlantic,"
        TimeZones += "Midway Island,"
        TimeZones += "Monrovia,"
        TimeZones += "Moscow,"
        TimeZones += "Nepa,"
        TimeZones += "Nnewfoundland,"
        TimeZones += "Paris,"
        TimeZones += "Perth,"
        TimeZones += "Prague,"
        TimeZones += "Rangoon,"
        TimeZones += "Santiago,"
        TimeZones += "Saskatchewan,"
        TimeZones += "Seoul,"
        TimeZones += "Sri Lanka,"
        TimeZones += "Sydney,"
        TimeZones += "Taipei,"
        TimeZones += "Tehran,"
        TimeZones += "Tokyo,"
        TimeZones += "Tongo,"
        TimeZones += "Vladivostok,"
        TimeZones += "Wellington,"
        TimeZones += "West Central Africa,"
        TimeZones += "Yakutsk,"
        ' The last entry has no trailing comma, so splitting on commas yields no empty item at the
        ' end.
        TimeZones += "UTC"
    End Function
    ''' <summary>
    ''' Turns raw text into a single-quoted SQL literal. Dialects 0 and 2 flatten control characters
    ''' to spaces, and any other dialect keeps them as concatenated character expressions. With CSV
    ''' set, quotes are not doubled, and for dialects 0 and 2 the value is also left unwrapped.
    ''' </summary>
    Public Function FormatSQLFieldValue(ByVal strData As String, Optional ByRef Dialect As Int16 = 0, Optional ByRef CSV As Boolean = False) As String
        Try
            ' Embedded single quotes are doubled before wrapping, so "O'Brien" becomes 'O''Brien'
            ' and cannot end the literal early.
            If CSV = False Then
                strData = Replace(strData, "'", "''")
            End If
            ' CRLF is replaced before lone CR and LF, so a Windows line break becomes one space
            ' instead of two.
            If Dialect = 0 Or Dialect = 2 Then
                strData = Replace(strData, vbCrLf, " ")
                strData = Replace(strData, vbCr, " ")
                strData = Replace(strData, vbLf, " ")
                strData = Replace(strData, vbTab, " ")
                If CSV = False Then
                    strData = "'" + strData + "'"
                End If
            Else
                ' The value is wrapped first because SQLControlReplace splits the literal at each
                ' control character and relies on the surrounding quotes to close and reopen the
                ' pieces.
                strData = "'" + strData + "'"
                ' CR is handled before LF, so with dialect 1 a CRLF pair becomes CHAR(13) +
                ' CHAR(10), the concatenation of the two piece expressions.
                If InStr(1, strData, vbCr) > 0 Then strData = SQLControlReplace(strData, 13, Dialect)
                If InStr(1, strData, vbLf) > 0 Then strData = SQLControlReplace(strData, 10, Dialect)
                If InStr(1, strData, vbTab) > 0 Then strData = SQLControlReplace(strData, 9, Dialect)
                ' Removes the empty literals that the splitting leaves behind. With dialect 1, two
                ' CRs in a row first give '' + CHAR(13) + '' + CHAR(13) + ''. This line makes that
                ' '' + CHAR(13) + CHAR(13) + '', and the two trims below leave CHAR(13) +
                ' CHAR(13).
                strData = Replace(strData, " + '' + ", " + ")
                If Right(strData, 5) = " + ''" Then
                    strData = Mid(strData, 1, Len(strData) - 5)
                End If
                If Left(strData, 5) = "'' + " Then
                    strData = Mid(strData, 6)
                End If
            End If
            FormatSQLFieldValue = strData
        Catch
            SystemError("FormSQLFieldValue", "")
            FormatSQLFieldValue = ""
        End Try
    End Function
    ''' <summary>
    ''' Replaces one occurrence of the control character per pass, always the leftmost, and rescans
    ''' until none are left. Each hit closes the current literal, appends the dialect expression and
    ''' reopens a literal. For example, with dialect 1, 'a' &amp; vbCr &amp; 'b' becomes 'a' +
    ''' CHAR(13) + 'b'.
    ''' </summary>
    Private Function SQLControlReplace(ByVal strData As String, ctrlChar As Int16, Dialect As Int16) As String
        Try
            ' Positions are held in Int16. For text whose match lies past 32767, CShort throws,
            ' and the Catch returns the string as far as it was processed.
            Dim i As Int16 = CShort(InStr(1, strData, Chr(ctrlChar)))
            Dim RghtStr, LeftStr As String
            Do While i > 0
                ' The closing concatenation is added only when characters follow the match, and
                ' the opening one only when characters precede it. Inside a literal wrapped by
                ' FormatSQLFieldValue, both conditions hold.
                If i < strData.Length Then
                    RghtStr = " + '"
                Else
                    RghtStr = ""
                End If
                If i > 1 Then
                    LeftStr = "' + "
                Else
                    LeftStr = ""
                End If
                ' The start of 1 and count of 1 limit Replace to the leftmost occurrence, which is
                ' the one found at position i.
                strData = Replace(strData, Chr(ctrlChar), LeftStr + SQLControlChar(ctrlChar, Dialect) + RghtStr, 1, 1)
                i = CShort(InStr(1, strData, Chr(ctrlChar)))
            Loop
            SQLControlReplace = strData
        Catch
            SQLControlReplace = strData
        End Try
    End Function
    ''' <summary>
    ''' Maps a character code to the dialect's SQL expression: CHAR(n) for dialects 1 and 2, CHR$(n)
    ''' for dialect 3, and a single space for any other value.
    ''' </summary>
    Private Function SQLControlChar(ByVal ASCII As Int16, ByVal Dialect As Int16) As String
        Select Case Dialect
            Case 1, 2
                SQLControlChar = "CHAR(" & CStr(ASCII) & ")"
            Case 3
                SQLControlChar = "CHR$(" & CStr(ASCII) & ")"
            Case Else
                SQLControlChar = " "
        End Select
    End Function
    ''' <summary>
    ''' Returns True for codes below 45, from 58 to 64, from 91 to 96 and above 122. Codes with no
    ''' matching case return False. That range includes 45 to 47, so hyphen, period and slash count
    ''' as alphanumeric here. For example, 32 (space) gives True and 65 gives False.
    ''' </summary>
    Public Function NoneAlphaNumericChar(ByVal A As Int16) As Boolean
        On Error Resume Next
        Select Case A
            Case Is < 45
                NoneAlphaNumericChar = True
            Case 58 To 64
                NoneAlphaNumericChar = True
            Case 91 To 96
                NoneAlphaNumericChar = True
            Case Is > 122
                NoneAlphaNumericChar = True
        End Select
    End Function
    Public Function ISLocalIPAddress(ByVal IP As String) As Boolean
        ' Determine if the specified IP Address string is a local IP ADDRESS.
        '   Entries	32	32-bit Internet Protocol version 4 (IPv4) addresses or 128-bit IP version 6 (IPv6) addresses.
        ' 1.	127.0.0.1 127 means that it is in the network class A, the most significant bit is off, 0.0.1 means 	"localhost".
        ' 2.	10.255.255.255	using the IP address range 	10.0.0.0 through 10.255.255.255 provides the capacity to configure over 16 million hosts.

        ' 3.	172.16.0.0 172.16.0.0 through 172.31.255.255 Any traffic to the 172.16   network is considered private network traffic.
        ' 4.	192.168.0.0	  192.168.0.0 through 192.168.255.255 Included 192.168.0.0/16 or prefix 192.168
        ' 5.	169.254.255.255	 169.254.0.0 - 169.254.255.255.  when a DHCP client fails to obtain a valid IP address from a usable DHCP server. Some ISP will use IP from this range assigned to a WAN interface. 
        ' 6.	255.255.255.255	 Corresponds to the broadcast address for the network represented by the special address 0.0.0.0.
        ' Reference http://www.whatsmyip.org/more-info-about-you/
        On Error Resume Next

        ' The test is a text pattern match on the string's prefix with no numeric parsing, so only
        ' these five prefix groups return True, and any other string, including an invalid one,
        ' returns False.
        If IP Like "127.*" Then Return True ' return true with any IP address that starts with 127. 127.0.0.1 
        If IP Like "192.168.*" Then Return True ' return true because the IP address given matched the pattern.
        If IP Like "10.*" Then Return True ' return true because the first part of the IP matches this pattern.
        If IP Like "172.1[6-9].*" Or IP Like "172.2[0-9].*" Or IP Like "172.3[01].*" Then Return True ' return true because the first part of the IP matches this pattern.
        If IP Like "169.254.*" Then Return True ' return true because the first part of the IP matches this pattern.
        Return False
    End Function
    ''' <summary>
    ''' Matching is case-insensitive and ignores surrounding spaces, so " French " gives "fr". A
    ''' name not listed leaves the function result unassigned, which for a String is Nothing.
    ''' </summary>
    Public Function LanguageCode(ByVal LanguageName As String) As String
        On Error Resume Next
        Select Case LanguageName.ToLower.Trim
            Case "arabic" : LanguageCode = "ar"
            Case "bulgarian" : LanguageCode = "bg"
            Case "catalan" : LanguageCode = "ca"
            Case "chinese (simplified)" : LanguageCode = "zh-CHS"
            Case "chinese (traditional)" : LanguageCode = "zh-CHT"
            Case "czech" : LanguageCode = "cs"
            Case "danish" : LanguageCode = "da"
            Case "dutch" : LanguageCode = "nl"
            Case "english" : LanguageCode = "en"
            Case "estonian" : LanguageCode = "et"
            Case "persian (farsi)" : LanguageCode = "fa"
            Case "finnish" : LanguageCode = "fi"
            Case "french" : LanguageCode = "fr"
            Case "german" : LanguageCode = "de"
            Case "greek" : LanguageCode = "el"
            Case "haitian creole" : LanguageCode = "ht"
            Case "hebrew" : LanguageCode = "he"
            Case "hindi" : LanguageCode = "hi"
            Case "hungarian" : LanguageCode = "hu"
            Case "indonesian" : LanguageCode = "id"
            Case "italian" : LanguageCode = "it"
            Case "japanese" : LanguageCode = "ja"
            Case "korean" : LanguageCode = "ko"
            Case "latvian" : LanguageCode = "lv"
            Case "lithuanian" : LanguageCode = "lt"
            Case "malay" : LanguageCode = "ms"
            Case "hmong daw" : LanguageCode = "mww"
            Case "norwegian" : LanguageCode = "no"
            Case "polish" : LanguageCode = "pl"
            Case "portuguese" : LanguageCode = "pt"
            Case "romanian" : LanguageCode = "ro"
            Case "russian" : LanguageCode = "ru"
            Case "slovak" : LanguageCode = "sk"
            Case "slovenian" : LanguageCode = "sl"
            Case "spanish" : LanguageCode = "es"
            Case "swedish" : LanguageCode = "sv"
            Case "thai" : LanguageCode = "th"
            Case "turkish" : LanguageCode = "tr"
            Case "ukrainian" : LanguageCode = "uk"
            Case "urdu" : LanguageCode = "ur"
            Case "vietnamese" : LanguageCode = "vi"
        End Select
    End Function
    ''' <summary>
    ''' This is the reverse of LanguageCode. The input is lowercased before matching, so "zh-CHS" as
    ''' returned by LanguageCode maps back to "Chinese (Simplified)". An unlisted code leaves the
    ''' result as Nothing.
    ''' </summary>
    Public Function LanguageName(ByVal LanguageCode As String) As String
        On Error Resume Next
        Select Case LanguageCode.ToLower.Trim
            Case "ar" : LanguageName = "Arabic"
            Case "bg" : LanguageName = "Bulgarian"
            Case "ca" : LanguageName = "Catalan"
            Case "zh-chs" : LanguageName = "Chinese (Simplified)"
            Case "zh-cht" : LanguageName = "Chinese (Traditional)"
            Case "cs" : LanguageName = "Czech"
            Case "da" : LanguageName = "Danish"
            Case "nl" : LanguageName = "Dutch"
            Case "en" : LanguageName = "English"
            Case "et" : LanguageName = "Estonian"
            Case "fa" : LanguageName = "Persian (Farsi)"
            Case "fi" : LanguageName = "Finnish"
            Case "fr" : LanguageName = "French"
            Case "de" : LanguageName = "German"
            Case "el" : LanguageName = "Greek"
            Case "ht" : LanguageName = "Haitian Creole"
            Case "he" : LanguageName = "Hebrew"
            Case "hi" : LanguageName = "Hindi"
            Case "hu" : LanguageName = "Hungarian"
            Case "id" : LanguageName = "Indonesian"
            Case "it" : LanguageName = "Italian"
            Case "ja" : LanguageName = "Japanese"
            Case "ko" : LanguageName = "Korean"
            Case "lv" : LanguageName = "Latvian"
            Case "lt" : LanguageName = "Lithuanian"
            Case "ms" : LanguageName = "Malay"
            Case "mww" : LanguageName = "Hmong Daw"
            Case "no" : LanguageName = "Norwegian"
            Case "pl" : LanguageName = "Polish"
            Case "pt" : LanguageName = "Portuguese"
            Case "ro" : LanguageName = "Romanian"
            Case "ru" : LanguageName = "Russian"
            Case "sk" : LanguageName = "Slovak"
            Case "sl" : LanguageName = "Slovenian"
            Case "es" : LanguageName = "Spanish"
            Case "sv" : LanguageName = "Swedish"
            Case "th" : LanguageName = "Thai"
            Case "tr" : LanguageName = "Turkish"
            Case "uk" : LanguageName = "Ukrainian"
            Case "ur" : LanguageName = "Urdu"
            Case "vi" : LanguageName = "Vietnamese"
        End Select
    End Function
End Module
