' Reads licence settings from the local machine registry and turns them into public flags and
' limits: edition level, evaluation state, node and client counts, and a list of allowed action
' class names. The constructor locates the settings key, then either marks a hosted install as
' fully licensed or runs GetSerials. GetSerials validates each comma-separated serial through
' ValidSerialNumber, which parses the serial into the shared SerialID scratch structure that
' GetSerials reads straight afterwards. An unlock code is checked against ResCDUL, and an
' evaluation install keeps its expiry marker in a separate writable licences key.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Security.Cryptography

Public Class clsLicence
	
	''' <summary>
	''' Scratch result of the last ValidSerialNumber call, so any caller must read it before
	''' validating another serial.
	''' </summary>
	Private SerialID As tpSerial
    ''' <summary>
    ''' One slot per comma-separated entry of the stored serial; slots for invalid or duplicate
    ''' entries keep default values.
    ''' </summary>
    Public Serials() As tpSerial
    Public SerialNumber As String
    Public SerialNumberHash As String
    Public Registered As Boolean
	Public RegisteredUser As String
	Public RegisteredEmail As String
	Public RegisteredContact As String
	Public UnlockCode As String
	Public CreatedOn As Date
	Public ValidFor As Integer
	Public EvaluationVersion As Boolean
    Public EvaluationExpires As Date
    Public EvaluationExpired As Boolean
    Public EvaluationLicenced As Boolean
    Public DealerVersion As Boolean
    Public MaxClients As Short
    Public MaxNodes As Short
    Public MaxMessagesPerDay As Integer
    Public Level As Short
    Public Managed As Boolean
    Public EnterpriseEdition As Boolean
    Public UpdatesUntil As Date
    Public HasSupport As Boolean
    Public Subscription As Boolean
    Public SubscriptionNextCheck As Date
    Public ISVista As Boolean
    Public ISRemoteAdmin As Boolean
    Public Hosted As Boolean
	Public HostedDomainName As String
    Public MultiNodesAllowed As Boolean
    Public DocumentFolders As String
    Public DocumentFiles As String
    Public NodeName As String
    Public OrderSupportURL As String
    Public ClassNames As String

    Public MyLicence As clsLicence
	Private ULViCount As Integer = 0
	Private Registry As Microsoft.Win32.RegistryKey
	Private PTLRegistry As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Empty on a native registry view, or the Wow6432Node prefix once settings were only found
    ''' there, so the licences key is opened in the same view.
    ''' </summary>
    Private WOW64 As String = ""
    ''' <summary>
    ''' Everything is computed once here; the public fields are plain values and are not refreshed
    ''' afterwards.
    ''' </summary>
    Public Sub New()

        ' The native path is tried first and the 32-bit-on-64-bit path second; when neither exists
        ' Registry stays Nothing.
        Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\LorlaRo\\Email2DB\\3\\Settings")
        If Registry Is Nothing Then
            Registry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\LorlaRo\\Email2DB\\3\\Settings")
            If Not Registry Is Nothing Then WOW64 = "Wow6432Node\\"
        End If
        ' Opened writable because GetSerials stores the first-run evaluation marker here.
        PTLRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\" & WOW64 & "LICENSES\" & "123-198920-19924", True)

        Hosted = Registry.GetValue("HostedEdition", False)
        RegisteredEmail = Registry.GetValue("RegisteredEmail", "").ToString
		RegisteredUser = Registry.GetValue("RegisteredUser", "").ToString
		RegisteredContact = Registry.GetValue("RegisteredUserContact", "").ToString

        ' A hosted install skips every serial check and is treated as licensed and non-evaluation.
        If Not Hosted Then
            GetSerials()
        Else
            EvaluationExpired = False
            EvaluationLicenced = True
            EvaluationVersion = False
        End If

        NodeName = My.Computer.Name
        OrderSupportURL = "http://www.vendor.example/ordersupportv3.aspx?serial=" & SerialNumber
        ' Level comes from the primary serial, or is forced to 3 or 0 by the evaluation logic in
        ' GetSerials; only levels 1 and 2 restrict ClassNames to a fixed list.
        Select Case Level
            Case 1 'Small Business
                ClassNames = "attachments,comment,csv,databaseupdate,databaseupdatecustom,forward,message,popup,print,translate"
            Case 2 'Small Business Plus
                ClassNames = "attachments,com,comment,csv,databaseupdate,databaseupdatecustom,excel,exchangecontact,facebook,fax,fileops,forward,ftp,httpget,httppost,if,else,endif,foreach,nextloop,exitloop,end,label,goto,message,outlookcontact,passto,popup,print,replace,report,run,script,service,set,sms,textfile,translate,twitter,vcal"
            Case 3 'Enterprise Single Node
                ClassNames = ""
                EnterpriseEdition = True
            Case 4 'Enterprise Multi Nodes
                ClassNames = ""
                MultiNodesAllowed = True
                EnterpriseEdition = True
            Case 5 'Enterprise Limited
                ClassNames = ""
                MaxMessagesPerDay = Registry.GetValue("MaxMessagesPerDay", 250)
                EnterpriseEdition = True
            Case 6 'Managed
                ClassNames = ""
                EnterpriseEdition = True
                Managed = True
            Case Else '0 - Trial
                ClassNames = ""
                EnterpriseEdition = True
        End Select
        ' Hosted overrides any level-based list.
        If Hosted Then ClassNames = ""
        If Hosted Then
            AppTitle = "Email2DB Cloud Edition"
            MsgBoxTitle = "Email2DB Cloud Edition"
        End If

    End Sub

    Private Sub GetSerials()

		Dim Expired As Boolean
        Dim Evaluation As Boolean
        Dim SerialCount As Integer
		Dim I As Integer
		Dim Licences() As String
        Dim LS As String
        Try

            UnlockCode = Registry.GetValue("UnlockCode", "").ToString
            SerialNumber = Registry.GetValue("SerialNumber", "").ToString
            ' Limits and flags are reset before parsing so that only the serials accepted below
            ' can raise them.
            MaxClients = 0
            MaxNodes = 0
            Registered = False
            EvaluationVersion = True
            Subscription = False

            If SerialNumber.Length > 0 Then
                Licences = Split(SerialNumber, ",")
                ' Serials is sized to the number of comma-separated entries, including empty ones,
                ' so indexes match positions in the list.
                ReDim Serials(UBound(Licences))
                For I = 0 To UBound(Licences)
                    If Licences(I).Length > 0 Then
                        If ValidSerialNumber(Licences(I)) = True Then
                            ' InList only sees entries stored so far, so a later repeat of an
                            ' earlier serial is skipped and not counted twice.
                            If Not InList(Licences(I)) Then
                                ' SerialID still holds the parse of Licences(I) from the
                                ' ValidSerialNumber call just made.
                                Serials(I) = SerialID
                                Licences(I) = SerialID.SerialNo
                                MaxNodes += SerialID.Sites
                                MaxClients += SerialID.Clients
                                ' Sites and clients add up across every accepted serial, but only
                                ' a non-additional serial (EditionID not 0) sets the primary
                                ' fields; if several appear, the last one wins.
                                If Not SerialID.Additional Then
                                    SerialNumber = SerialID.SerialNo
                                    Level = SerialID.EditionID
                                    Subscription = SerialID.Subscription
                                    CreatedOn = SerialID.CreatedOn
                                    ValidFor = SerialID.ValidFor
                                    ' A nonzero ValidFor marks a time-limited serial; with zero
                                    ' sites and clients as well it counts as an evaluation-only
                                    ' serial.
                                    If SerialID.ValidFor > 0 Then
                                        Expired = True
                                        If SerialID.Clients = 0 And SerialID.Sites = 0 Then Evaluation = True
                                    End If
                                End If
                                SerialCount += 1
                            End If
                        End If
                    End If
                Next
            End If

            ' SerialNumber now holds the primary serial if one was found, otherwise the raw stored
            ' string.
            If SerialNumber.Length > 0 Then
                SerialNumberHash = URLEncode(MD5Hash(SerialNumber, "")).ToLower
            Else
                SerialNumberHash = URLEncode("Ugno57a6A6QvA/4S6AkqbA==").ToLower
            End If
            ' Revalidating also overwrites SerialID; any of the following checks can still force
            ' evaluation mode.
            EvaluationVersion = Not ValidSerialNumber(SerialNumber)
            If Expired Then EvaluationVersion = True

            If MaxNodes = 0 Or MaxClients = 0 Then EvaluationVersion = True

            ' An empty unlock code leaves Registered false without forcing evaluation; a non-empty
            ' one must equal ResCDUL of the registered user and serial.
            If UnlockCode.Length > 0 Then
                If UnlockCode <> ResCDUL(RegisteredUser, SerialNumber) Then
                    EvaluationVersion = True
                Else
                    Registered = True
                End If
            End If

            ' For evaluation installs the V3 value in the licences key records when the trial
            ' began.
            If EvaluationVersion Then
                LS = PTLRegistry.GetValue("V3", "").ToString
                ' First run: the marker is written and the trial runs 30 days from today at level
                ' 3.
                If LS.Length = 0 Then
                    LS = EvalString()
                    PTLRegistry.SetValue("V3", LS)
                    EvaluationExpires = Now.Date.AddDays(30)
                    Level = 3
                Else
                    ' A time-limited serial takes its expiry from CreatedOn plus ValidFor instead
                    ' of from the marker.
                    If Not Expired Then
                        EvaluationExpires = EvalDate(LS)
                        Level = 3
                    Else
                        EvaluationExpires = CreatedOn.AddDays(ValidFor)
                    End If
                End If
                If Expired Then
                    EvaluationExpires = CreatedOn.AddDays(ValidFor)
                End If
                ' An expiry date in the past, or an evaluation-only serial, ends the trial and
                ' zeroes the limits and level.
                If EvaluationExpires < Now.Date Or DateDiff("d", EvaluationExpires, Now.Date) > 92 Or Evaluation Then
                    EvaluationExpired = True
                    MaxClients = 0
                    MaxNodes = 0
					Level = 0
				Else
					EvaluationExpired = False
                    ' A running trial is guaranteed at least 10 nodes and 10 clients.
                    If MaxNodes < 10 Then MaxNodes = 10
                    If MaxClients < 10 Then MaxClients = 10
                End If
			Else
                ' Non-evaluation installs get a rolling expiry 30 days from today and are never
                ' marked expired.
                EvaluationExpires = Now.Date.AddDays(30)
                EvaluationExpired = False
			End If
		Catch
			SystemError("Globals.GetSerials", "")
		End Try

	End Sub
	
	''' <summary>
	''' Linear scan of Serials by SerialNo; unfilled slots have no serial and cannot match a real
	''' entry.
	''' </summary>
	Private Function InList(ByVal Serial As String) As Boolean
		
		Dim N As Integer
        Try
			InList = False
            For N = 0 To UBound(Serials)
				If Serials(N).SerialNo = Serial Then
					InList = True
					Exit Function
				End If
			Next 
		Catch 
			SystemError("Globals.InList", "")
		End Try
		
	End Function
	
    ''' <summary>
    ''' Parses a dashed serial into SerialID and returns whether it passes every check; the fields
    ''' are filled even when the result is False.
    ''' </summary>
    Public Function ValidSerialNumber(ByVal Serial As String) As Boolean

        Dim SerialMinusCheckdigit As String
        Dim CheckDigit As String
        Try
            SerialID.Sites = 0
            SerialID.Clients = 0
            SerialID.Additional = True
            SerialID.SerialNo = ""
            SerialID.Valid = False
            ' A serial is 30 characters with exactly 4 dashes, leaving 26 characters once the
            ' dashes are removed.
            If Len(Serial) <> 30 Then Exit Function
            ' RESCNTDshes also returns 0 when the first character code differs from RESCNTv, so
            ' that case is rejected here too.
            If RESCNTDshes(Serial) <> 4 Then Exit Function
            SerialID.SerialNo = Serial
            Serial = Replace(Serial, "-", "")
            ' Rejoins the five dash-free blocks in a different order: characters 1-6, 17-21,
            ' 22-26, 7-11, 12-16.
            SerialMinusCheckdigit = Mid(Serial, 1, 6) & Mid(Serial, 17, 5) & Mid(Serial, 22, 5) & Mid(Serial, 7, 5) & Mid(Serial, 12, 5)
            ' The last 8 of the 26 rearranged characters are the check digits, and the first 18
            ' are the payload decoded below.
            CheckDigit = Mid(SerialMinusCheckdigit, Len(SerialMinusCheckdigit) - 7)
            SerialMinusCheckdigit = Mid(SerialMinusCheckdigit, 1, Len(SerialMinusCheckdigit) - 8)
            If CheckDigit = Me.CheckDigit(SerialMinusCheckdigit) Then
                SerialID.Valid = True
            Else
                SerialID.Valid = False
            End If
            ' The payload is hexadecimal: 1-2 reseller, 3 program, 4 edition, 5-7 sites, 8-10
            ' clients, 11-12 ValidFor days, 13-15 creation day offset.
            SerialID.ResellerID = CInt("&h" & Mid(SerialMinusCheckdigit, 1, 2))
            SerialID.ProgID = CInt("&h" & Mid(SerialMinusCheckdigit, 3, 1))
            SerialID.EditionID = CInt("&h" & Mid(SerialMinusCheckdigit, 4, 1))
            If SerialID.ProgID <> 10 Then
                SerialID.Valid = False
            End If
            If SerialID.EditionID = 0 Then
                SerialID.Additional = True
            Else
                SerialID.Additional = False
            End If
            ' Edition values above 10 mark a subscription; for example hex C is 12, giving
            ' Subscription True and EditionID 2.
            If SerialID.EditionID > 10 Then
                SerialID.Subscription = True
                SerialID.EditionID = SerialID.EditionID - 10
            Else
                SerialID.Subscription = False
            End If
            SerialID.Sites = CInt("&h" & Mid(SerialMinusCheckdigit, 5, 3))
            SerialID.Clients = CInt("&h" & Mid(SerialMinusCheckdigit, 8, 3))
            SerialID.ValidFor = CInt("&h" & Mid(SerialMinusCheckdigit, 11, 2))
            ' Three hex digits reach at most FFF, which is 4095 days after 1 January 2000.
            SerialID.CreatedOn = DateAdd("d", CInt("&h" & Mid(SerialMinusCheckdigit, 13, 3)), DateSerial(2000, 1, 1))
            ' Once the decoded year is ten or more years behind the current year, the creation
            ' date is moved forward ten years, so the day offset cycles.
            If DateAndTime.Year(Now) - DateAndTime.Year(SerialID.CreatedOn) >= 10 Then
                SerialID.CreatedOn = DateAdd("yyyy", 10, SerialID.CreatedOn)
            End If
            ' A time-limited serial past CreatedOn plus ValidFor days keeps its validity but loses
            ' all sites and clients.
            If SerialID.ValidFor > 0 Then
                If DateAdd("d", SerialID.ValidFor, SerialID.CreatedOn) < Now.Date Then
                    SerialID.Clients = 0
                    SerialID.Sites = 0
                End If
            End If
            ' These range checks reject out-of-range counts, resellers and editions even when the
            ' check digits match.
            If SerialID.Sites > 200 Then
                SerialID.Valid = False
            End If
            If SerialID.Clients > 500 Then
                SerialID.Valid = False
            End If
            If SerialID.ResellerID > 110 Then
                SerialID.Valid = False
            End If
            If SerialID.EditionID > 6 Then
                SerialID.Valid = False
            End If
            If SerialID.ResellerID > 150 Or SerialID.ResellerID < 100 Then
                SerialID.Valid = False
            End If
            If SerialID.CreatedOn < DateSerial(2011, 1, 1) Then SerialID.Valid = False

            ValidSerialNumber = SerialID.Valid

        Catch
            SerialID.Sites = 0
            SerialID.Clients = 0
            SerialID.Valid = False
            ValidSerialNumber = False
        End Try

    End Function
	
    ''' <summary>
    ''' The check digits are ResCDULV3 of a fixed name and the 18-character payload.
    ''' </summary>
    Private Function CheckDigit(ByVal SN As String) As String

        CheckDigit = ResCDULV3("LICENCE_KEY_PLACEHOLDER", SN)

    End Function
	
	''' <summary>
	''' Counts dashes in the string, but returns 0 unless the first character code equals RESCNTv.
	''' </summary>
	Private Function RESCNTDshes(ByVal strVal As String) As Integer
		
		Dim AscVal As Integer
		Dim I, RetVal As Integer
		
		Try 
			RetVal = 0
			For I = 1 To strVal.Length
				If Mid(strVal, I, 1) = "-" Then RetVal = RetVal + 1
				If I = 1 Then AscVal = Asc(Mid(strVal, I, 1))
			Next 
			If AscVal <> RESCNTv Then RetVal = 0
			RESCNTDshes = RetVal
		Catch 
			SystemError("Globals.RESCNTDshes", "")
			RESCNTDshes = 0
		End Try
		
	End Function
	
	''' <summary>
	''' Returns a fixed character code compared against the first character of a serial.
	''' </summary>
	Private Function RESCNTv() As Integer
		
		RESCNTv = 100 + 54
		RESCNTv = RESCNTv - 100
		
	End Function
	
	''' <summary>
	''' Builds 8 hex characters from the serial payload and a name; any runtime error jumps to Done
	''' and leaves the result Nothing, which never equals real check digits.
	''' </summary>
	Private Function ResCDULV3(ByVal Name As String, ByVal SerialNumber As String) As String

        Dim sScramble As Short = 34
        Const sEnd As Short = 33
        Const sHex As Short = 16
        On Error GoTo Done
        Dim iFP As Int64
        Dim iSP As Int64
        Dim n As Integer
        Dim SerialMinus As String = Replace(SerialNumber, "1", Chr(75 + sScramble) & "u" & Chr(82 + sScramble))
		' A short name is extended with the altered serial so that the per-character loop below
		' always has a name character at each position.
		If Len(Name) < Len(SerialMinus) Then
            Name = Name & SerialMinus
        End If
        ' iFP starts from the first character code times the length, then adds each serial
        ' character code XORed with the name character at the same position.
        iFP = (Asc(Mid(SerialMinus, 1, 1)) * Len(SerialMinus)) + sScramble
        iFP = iFP + (sScramble * sScramble)
        For n = 1 To SerialMinus.Length
            iFP = iFP + (CInt(Asc(Mid(SerialMinus, n, 1))) Xor CInt(Asc(Mid(Name, n, 1))))
        Next
        iFP = iFP + (Asc(Mid(SerialMinus, 3, 1)) * Asc(Mid(SerialMinus, Len(SerialMinus), 1)))
        ' Doubling the string ensures that position 20 exists even for short input.
        SerialMinus = SerialMinus + SerialMinus
        n = Asc(Mid(SerialMinus, 20, 1))
        ' The character code at position 20 picks a second index, capped inside the doubled
        ' string.
        If n > SerialMinus.Length Then n = SerialMinus.Length - 1
        iSP = (iFP - (sScramble * Asc(Mid(SerialMinus, n, 1))))
        ' Only the last 8 hex characters of the two joined values are kept, padded with zeros when
        ' shorter.
        ResCDULV3 = Right("00000000" & Hex(iFP) & Hex(iSP), 8)
    Done:
        Exit Function

    End Function
	
    ''' <summary>
    ''' Derives the expected unlock code from the registered user name and serial as "hex-hex"; an
    ''' error jumps to Done and returns Nothing, so the comparison in GetSerials fails.
    ''' </summary>
    Public Function ResCDUL(ByVal Name As String, ByVal SerialNumber As String) As String

        Dim sScramble As Short = 34
        Const sEnd As Short = 33
        Const sHex As Short = 16
        Dim n, iSP As Object
        Dim iFP As Integer
        On Error GoTo Done
        ' Spaces become underscores before trimming, so inner spaces survive as underscores and
        ' only the two padding spaces appended next remain.
        Name = Replace(Name, " ", "_")
        '** clean the name: upper case + trailing 2 spaces
        Name = UCase(Trim(Name)) & "  "
        '** Get rid of commas, brackets, dots
        Name = Replace(Name, ".", "")
        Name = Replace(Name, "(", "")
        Name = Replace(Name, ")", "")
        Name = Replace(Name, ",", "")
        '**Too short ?, double it to get more bits
        If Len(Name) < 12 Then Name = Name & Name
        '** scramble the serial number
        SerialNumber = SerialNumber & Name
        ' The replacements run in sequence, so each one also acts on text inserted by the ones
        ' before it; changing their order changes every code.
        SerialNumber = Replace(SerialNumber, "E",
                               Chr(sScramble + 4 + 59) & Chr(sScramble + 4 + 69) & " kkj3989dt      ")
        SerialNumber = Replace(SerialNumber, "O",
                               Chr(sScramble + 82) & Chr(sScramble + sScramble + 43) & Chr(sScramble + sScramble + 41))
        SerialNumber = Replace(SerialNumber, "A",
                               "A" & Chr(sScramble + 18 + 34) & Chr(sScramble + 3 + sScramble))
        SerialNumber = Replace(SerialNumber, "I",
                               Chr(sScramble + 40 + 35) & "u" & Chr(sScramble + 36 + 46))
        SerialNumber = Replace(SerialNumber, "U", "ley")
        SerialNumber = Replace(SerialNumber, "P", "67ha  ")
        SerialNumber = Replace(SerialNumber, "T", "jsimk3l3     ")
        SerialNumber = Replace(SerialNumber, "S", "jj883mj4          ")
        SerialNumber = Replace(SerialNumber, "1", "Z ")
        ' n starts from the first character code times the length, then adds the codes of the
        ' first half of the string, each weighted by its position.
        n = (Asc(Mid(SerialNumber, 1, 1)) * Len(SerialNumber)) + sScramble
        ULViCount += 1
        n = n + (sScramble * sScramble)
        For iFP = 1 To Len(SerialNumber) \ 2
            n = n + (Asc(Mid(SerialNumber, iFP, 1)) * iFP)
        Next
        n = n + (Asc(Mid(SerialNumber, 3, 1)) * Asc(Mid(SerialNumber, Len(SerialNumber), 1)))
        n = n + (Asc(Mid(SerialNumber, Len(SerialNumber), 1)) * 9)
        n = n + 333843
        ' Doubling guarantees a character at position 20 for the index lookup below.
        SerialNumber = SerialNumber & SerialNumber
        iFP = Asc(Mid(SerialNumber, 20, 1))
        If iFP > Len(SerialNumber) Then iFP = Len(SerialNumber) - 1
        iSP = CLng(n - (sScramble * Asc(Mid(SerialNumber, iFP, 1))))
        ' Hex output is upper case, so a stored unlock code must match that case exactly.
        ResCDUL = Hex(n) & "-" & Hex(iSP)
    Done:
        Exit Function

    End Function

    ''' <summary>
    ''' The marker is "3338" followed by the day count since 1 January 1900 plus 30; if today were
    ''' day 45000, it would be 333845030.
    ''' </summary>
    Public Function EvalString() As String
        Dim LS As Long
        LS = DateDiff("d", DateSerial(1900, 1, 1), Now.Date)
        LS = LS + 30
        Return "3338" & Trim(Str(LS))
    End Function

    ''' <summary>
    ''' Reads the day count after the four-character prefix; 333845030 gives day 45030 after 1
    ''' January 1900, the trial end.
    ''' </summary>
    Public Function EvalDate(ByVal Es As String) As Date
        Dim LD As Long
        LD = Val(Mid(Es, 5))
        Return DateAdd("d", LD, DateSerial(1900, 1, 1))
    End Function

    ''' <summary>
    ''' Mixes the codes of the first, middle and last characters with today's day, month and year,
    ''' so the result changes daily; errors return an empty string.
    ''' </summary>
    Function EncryptDateString(ByVal Data As String) As String

        Dim ret As Long
        Dim N1, N2, N3 As Long
        Dim DS As String

        Try
            DS = Mid(Data, 1, 1)
            N1 = Asc(DS)
            ' Integer division picks the middle; for a 3-character string it is position 1, the
            ' same as the first character.
            DS = Mid(Data, Data.Length \ 2, 1)
            N2 = Asc(DS)
            DS = Mid(Data, Data.Length, 1)
            N3 = Asc(DS)
            ' For "ABC" this gives 65 - 20 + 2×65 + 3×67 = 376.
            N1 = N1 - 20 + (N2 * 2) + (N3 * 3)
            ret = Now.Day * Now.Month
            ret = ret * N1
            ret = ret + Now.Year
            ret = ret * Now.Day
            EncryptDateString = ret.ToString.Trim
        Catch
            SystemError("EncryptDateString", "")
            EncryptDateString = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the same fixed string whatever address is passed.
    ''' </summary>
    Public Function EvaluationLicence(ByVal EmailAddress As String) As String

        Return "111-1025000100-100000"

    End Function
    ''' <summary>
    ''' Decoded fields of one serial, filled by ValidSerialNumber.
    ''' </summary>
    Public Structure tpSerial
        Dim SerialNo As String
        Dim Valid As Boolean
        Dim ResellerID As Integer
        Dim ProgID As Integer
        Dim EditionID As Integer
        Dim Sites As Integer
        Dim Clients As Integer
        Dim CreatedOn As Date
        Dim ValidFor As Integer
        Dim Subscription As Boolean
        ''' <summary>
        ''' True when EditionID is 0, meaning the serial only adds sites and clients and does not
        ''' set the edition.
        ''' </summary>
        Dim Additional As Boolean
    End Structure


End Class
