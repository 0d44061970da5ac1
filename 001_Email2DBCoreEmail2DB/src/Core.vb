' Application-wide globals and helper routines shared across the program. The helpers cover error
' reporting, SQL identifier quoting driven by a reserved-word table, placeholder token lists, key
' and ID generation, date, time and size formatting, and a reversible hex encoding for non-Latin-1
' text. LoadReservedWords and LoadFixedFieldReplacements fill module arrays that SQLField and
' BuiltInFields read, so they must run before those functions give full results. Most helpers send
' failures to SystemError, which shows a dialog unless NoMessageBox is set, records the report in
' SystemErrorLast and appends it to a local log.
Option Explicit On
Imports System.Data.SqlClient
Imports System.IO
Imports Chilkat


Partial Public Module Core

    ''FullName = Path & FileTitle & Extension
    Public Level As Short
    Public OSVersion As Integer
    ''' <summary>
    ''' The initializer makes this True while the module's field initializers run, and the module
    ''' constructor then sets it to False, so a SystemError raised while the collection objects
    ''' below are being created only logs.
    ''' </summary>
    Public NoMessageBox As Boolean = True ' off only while the globals below are built; see Sub New
    Public SystemErrorLast As String

    Public PSL As String = "Seldelio Software"
    Public AppPath As String = Application.ExecutablePath
    Public DDFPath As String = Application.CommonAppDataPath
    Public DDFPathClient As String = Application.UserAppDataPath
    Public BuildNo As String = Application.ProductVersion
    Public BuildNoServer As String
    Public MsgBoxTitle As String = "Email2DB"
    Public AppTitle As String = "Email2DB"
    Public AppDomain As String = "http://www.vendor.example"
    Public AppOrderPage As String = "http://www.vendor.example/order.aspx"
    Public AppSupportPage As String = "http://www.vendor.example/support.aspx"
    Public AppRegisterPage As String = "http://www.vendor.example/register.aspx"
    Public WOW64 As String = ""

    Public GlobalSettings As New clsGlobalSettings
    Public MyLicence As New clsLicence
    Public Server As New clsServerConnection
    Public EMessage As New clsMessage
    Public Organizations As New colOrganization
    Public Users As New colUsers
    Public Accounts As New colAccounts
    Public Folders As New colUserFolders
    Public Snippets As New colSnippets
    Public MessageStore As New clsMessageStoreView

    Public OutLookContactFields As String
    Public ExchangeContactFields As String

    Public EncryptPassword As String
    Private CEncode As New Chilkat.Crypt2
    Public SyntaxColor As tpSyntax

    ''' <summary>
    ''' One-based array of %Name% tokens whose slot 0 stays empty; FixedFieldReplacementsNo holds
    ''' the highest valid index.
    ''' </summary>
    Public FixedFieldReplacements As String()
    Public FixedFieldReplacementsNo As Integer

    ''' <summary>
    ''' One-based and lowercased like FixedFieldReplacements; IsReservedWord scans slots 1 to
    ''' NoReservedWords.
    ''' </summary>
    Private ReservedWords As String()
    Private NoReservedWords As Integer

    ''' <summary>
    ''' SQLField compares the Dialect argument against this value alongside the DBEngines values,
    ''' and treats it as the dialect whose identifiers are always bracket-quoted.
    ''' </summary>
    Private Const AccessDialect As Short = 3

    Sub New()
        ' Start-up errors are only logged: a caller can set NoMessageBox only after this.
        NoMessageBox = False
    End Sub

    ''' <summary>
    ''' Uses the explicit ErrDesc when it is non-empty and falls back to Err.Description otherwise,
    ''' so a caller in a Catch block can pass nothing and still get the active error text.
    ''' </summary>
    Public Sub SystemError(ByVal ProcName As String, Optional ByRef ErrDesc As String = "")
        Dim ErrorDescription As String
        Dim Report As String

        If ErrDesc.Length > 0 Then
            ErrorDescription = ErrDesc
        Else
            ErrorDescription = Err.Description
        End If

        Try
            ' The text is capped at 200 characters and CRLFs are turned into spaces, so each
            ' report stays a single log line.
            If ErrorDescription.Length > 200 Then ErrorDescription = Mid(ErrorDescription, 1, 200)
            ErrorDescription = Replace(ErrorDescription, vbCrLf, " ")
            Report = My.Application.Info.AssemblyName & " " & ErrorDescription & " FROM " & ProcName

            ' The report is stored in SystemErrorLast and logged whether or not the dialog is
            ' shown.
            If NoMessageBox = False Then
                MsgBox("System Error" & vbCrLf & vbCrLf & Report, MsgBoxStyle.Critical, "Email2DBCore")
            End If

            SystemErrorLast = Report

            SystemErrorLocalLog(Report)
        Catch
            ' If the reporting itself fails, SystemErrorLast receives that failure's description
            ' in place of the report.
            SystemErrorLast = Err.Description
        End Try
    End Sub

    Public Sub SystemErrorLocalLog(ByRef MSG As String)
        Try
            Dim LineOut As String

            ' The sortable yyyy-MM-dd HH:mm:ss prefix and the trailing CRLF give one dated entry
            ' per line.
            LineOut = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & MSG & vbCrLf

            ' Appends one timestamped line per call to a log in the executable's folder. Write
            ' failures are ignored.
            My.Computer.FileSystem.WriteAllText(Path.Combine(Application.StartupPath, "SystemError_" & My.Application.Info.AssemblyName & ".log"), LineOut, True)

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' For a non-Access dialect, a name is quoted only if it contains a space or appears in the
    ''' reserved-word table. For example, Order under MySQL becomes `Order`, while OrderDate is
    ''' returned unchanged. Before LoadReservedWords runs, only names with spaces are quoted.
    ''' </summary>
    Public Function SQLField(ByVal Field As String, ByVal Dialect As Short) As String
        Dim Special As Boolean

        If Dialect <> AccessDialect Then
            ' InStr returns a position, so any non-zero value, meaning a space was found, makes
            ' the Or test true.
            If InStr(1, Field, " ") Or IsReservedWord(Field) Then
                Special = True
            End If
        ElseIf Dialect = AccessDialect Then 'must always use braces
            Special = True
        End If

        If Special Then
            Select Case Dialect
                Case AccessDialect, DBEngines.MSSQLServerEngine
                    'Individually quote all references to fields,tables and columns
                    Field = "[" & Field & "]"
                Case DBEngines.MYSQLEngine
                    Field = "`" & Field & "`"
                ' Any engine not matched above gets the double-quote form, e.g. my field becomes
                ' "my field".
                Case Else
                    Field = """" & Field & """"

            End Select
        End If

        Return Field
    End Function

    Public Function NoWebServicesMessage(ByVal WebServicesURL As String, Optional ByVal ErrorMessage As String = "") As String
        On Error Resume Next
        ' Every %APPNAME% is replaced with AppTitle, and the Error Message section is appended
        ' only when ErrorMessage is non-empty.
        Return Replace("To view messages using a remote %APPNAME% Administrator the %APPNAME% Web Services must be configured." & vbCrLf & vbCrLf & "Please configure the %APPNAME% Web Services on the %APPNAME% Server Computer and enter the URL into the %APPNAME% Program Options." & vbCrLf & vbCrLf & "Web Services URL Set To:" & vbCrLf & WebServicesURL & vbCrLf & vbCrLf & IIf((ErrorMessage.Length > 0), "Error Message:" & vbCrLf & ErrorMessage, ""), "%APPNAME%", AppTitle)
    End Function

    ''' <summary>
    ''' Lowercases the candidate because the table is stored lowercased. The result is False when
    ''' nothing matches or the table is not yet loaded.
    ''' </summary>
    Private Function IsReservedWord(ByVal FieldName As String) As Boolean
        Try
            Dim I As Integer

            FieldName = FieldName.ToLower

            For I = 1 To NoReservedWords
                If FieldName = ReservedWords(I) Then
                    Return True
                End If
            Next


        Catch

        End Try
    End Function

    ''' <summary>
    ''' Compares trimmed, lowercased entries against the trimmed, lowercased word and skips empty
    ''' entries. For example, " Sales, ,HR" matches "hr" but not "". An empty list returns False at
    ''' once.
    ''' </summary>
    Public Function IsWordInList(ByRef CommaSeparatedList As String, ByVal Word As String) As Boolean
        Dim Words As String()
        Dim I As Short

        Try
            If CommaSeparatedList.Length > 0 Then
                Word = Word.ToLower.Trim

                Words = Split(CommaSeparatedList, ",")

                For I = 0 To UBound(Words)
                    If Len(Words(I)) > 0 Then
                        If Words(I).ToLower.Trim = Word Then
                            Return True
                        End If
                    End If
                Next
            End If

        Catch
            SystemError("IsWordInList")
        End Try
    End Function

    ''' <summary>
    ''' Wraps each name in percent signs, so Date becomes %Date% in slot 1 and CRLF ends up in the
    ''' last slot.
    ''' </summary>
    Public Sub LoadFixedFieldReplacements()
        On Error Resume Next
        Dim substi As Integer
        Dim Substitutions As String() = Split("Date,Time,Hour,Minute,Year,DateTime,SQLDate,SQLDateTime,Timer,DayOfWeek,WeekdayNumber,MonthNumber,MonthName,LastErrorNumber,LastErrorText,FreeDiscSpace,Root,TriggerLog,AccountName,AccountID,TriggerName,TriggerID,OrganizationName,OrganizationID,OrganizationEmail,CR,LF,CRLF", ",")

        FixedFieldReplacementsNo = UBound(Substitutions) + 1

        ReDim FixedFieldReplacements(FixedFieldReplacementsNo)

        For substi = 1 To FixedFieldReplacementsNo
            FixedFieldReplacements(substi) = "%" & Substitutions(substi - 1) & "%"
        Next
    End Sub

    ''' <summary>
    ''' The message tokens are listed first and the fixed tokens follow. If
    ''' LoadFixedFieldReplacements has not run, the count is zero and only the message tokens are
    ''' returned.
    ''' </summary>
    Public Function BuiltInFields() As String
        On Error Resume Next
        Dim substi As Short
        Dim FieldList As String

        FieldList = "%msg_body%,%msg_html%,%msg_to%,%msg_towithnames%,%msg_from%,%msg_fromname%,%msg_fromip%,%msg_cc%,%msg_ccwithnames%,%msg_date%,%msg_bcc%,%msg_bccwithnames%,%msg_subject%,%msg_digest%,%msg_messageid%,%msg_replyto%,%msg_inreplyto%,%msg_references%,%msg_return_path%,%msg_headers%,%msg_mimetext%,%msg_attachments%,%msg_attachmentcount%,%msg_attachmentinlinecount%,%msg_attachmentlistwithsizes%,%msg_size%,%msg_geocity%,%msg_geocountry%,%msg_geoorganization%,%msg_wordindex%,%msg_wordindexsorted%,%msg_wordindexwithcount%,%msg_wordindexwithcountsorted%,%msg_validationurl%,%msg_viewurl%"

        For substi = 1 To FixedFieldReplacementsNo
            ' This skips the empty slots of the one-based array.
            If FixedFieldReplacements(substi).Length > 0 Then
                FieldList = FieldList & "," & FixedFieldReplacements(substi)
            End If
        Next

        Return FieldList
    End Function

    Public Sub LoadReservedWords()
        Try
            Dim ReservedList As String
            Dim Substitutions As String()
            Dim fieldno As Integer
            Dim FileName As String
            Dim SQLReservedFile As StreamReader
            Dim Reserved As String

            ' The built-in list is lowercased as a whole so that IsReservedWord can match in any
            ' case; duplicates such as Distinct only cost an extra comparison.
            ReservedList = LCase("Name,Domain,Add,All,Alter,AND,ANY,AS,AT,Asc,AutoIncrement,AVA,Backup,Between,Binary,Bit,BOOLEAN,By,Create,BYTE,Char,Character,Column,Constraint,Count,Counter,CURRENCY,Database,Date,DateTime,Delete,Desc,Disallow,Distinct,Distinct,Row,DOUBLE,Drop,Exists,From,Float,Float4,Float8,Foreign,General,Group,Guid,Having,Inner,Insert,Ignore,IMP,IN,Index,INT,INTEGER,Integer1,Integer2,Integer4,Into,IS,JOIN,Key,Left,Level,LIKE,Logical,LONG,LongBinary,LONGTEXTMAX,Memo,Min,MOD,Money,NOT,NULL,Number,Numeric,OLEObject,ON,Pivot,OPTION,Primary,Order,Outer,OwnerAccess,Parameters,Percent,Real,References,Right,SELECT,SET,Short,SINGLE,SmallInt,Some,Stdev,Stdevp,STRING,Sum,Table,TableId,Text,Time,TimeStamp,Top,Transform,Union,Unique,Update,Value,Values,Var,VarBinary,VarChar,Varp,Where,WITH,YesNo")

            Substitutions = Split(ReservedList, ",")

            NoReservedWords = UBound(Substitutions) + 1

            ReDim ReservedWords(NoReservedWords)

            For fieldno = 1 To NoReservedWords
                ReservedWords(fieldno) = Substitutions(fieldno - 1)
            Next

            'Extra reserved words can be added in Applications folder
            FileName = AppPath & "SQLRESERVED.TXT"

            ' Each non-empty line of the optional file is lowercased and appended, growing the
            ' array by one slot per word.
            If My.Computer.FileSystem.FileExists(FileName) Then
                SQLReservedFile = New StreamReader(FileName)

                While Not SQLReservedFile.EndOfStream
                    Reserved = SQLReservedFile.ReadLine
                    If Reserved.Length > 0 Then
                        NoReservedWords = NoReservedWords + 1
                        ReDim Preserve ReservedWords(NoReservedWords)
                        ReservedWords(NoReservedWords) = LCase(Reserved)
                    End If
                End While
                SQLReservedFile.Close()
            End If

        Catch
            SystemError("LoadReservedWords")
        End Try
    End Sub


    ''' <summary>
    ''' Both lists are pipe-delimited field names, one for each kind of contact source, kept as
    ''' plain strings.
    ''' </summary>
    Public Sub LoadOutlookContactFields()
        OutLookContactFields = "Account|Anniversary|AssistantName|AssistantTelephoneNumber|BillingInformation|Birthday|Body|Business2TelephoneNumber|BusinessAddress|BusinessAddressCity|BusinessAddressCountry|BusinessAddressPostalCode|BusinessAddressPostOfficeBox|BusinessAddressState|BusinessAddressStreet|BusinessFaxNumber|BusinessHomePage|BusinessTelephoneNumber|CallbackTelephoneNumber|CarTelephoneNumber|Categories|Children|Companies|CompanyMainTelephoneNumber|CompanyName|ComputerNetworkName|CustomerID|Department|Email1Address|Email1AddressType|Email1DisplayName|Email2Address|Email2AddressType|Email2DisplayName|Email3Address|Email3AddressType|Email3DisplayName|FileAs|FirstName|FTPSite|FullName|Gender|GovernmentIDNumber|Hobby|Home2TelephoneNumber|HomeAddress|HomeAddressCity|HomeAddressCountry|HomeAddressPostalCode|HomeAddressPostOfficeBox|HomeAddressState|HomeAddressStreet|HomeFaxNumber|HomeTelephoneNumber"
        OutLookContactFields = OutLookContactFields & "|IMAddress|Importance|Initials|InternetFreeBusyAddress|ISDNNumber|JobTitle|Journal|Language|LastName|MailingAddress|MailingAddressCity|MailingAddressCountry|MailingAddressPostalCode|MailingAddressPostOfficeBox|MailingAddressState|MailingAddressStreet|ManagerName|MessageClass|MiddleName|Mileage|MobileTelephoneNumber|NetMeetingAlias|NetMeetingServer|NickName|NoAging|OfficeLocation|OrganizationalIDNumber|OtherAddress|OtherAddressCity|OtherAddressCountry|OtherAddressPostalCode|OtherAddressPostOfficeBox|OtherAddressState|OtherAddressStreet|OtherFaxNumber|OtherTelephoneNumber|PagerNumber|PersonalHomePage|PrimaryTelephoneNumber|Profession|RadioTelephoneNumber|ReferredBy|Sensitivity|Spouse|Subject|Suffix|TelexNumber|Title|TTYTDDTelephoneNumber|UnRead|User1|User2|User3|User4|UserCertificate|WebPage|YomiCompanyName|YomiFirstName|YomiLastName"

        ExchangeContactFields = "AssistantName|AssistantPhone|Birthday|BusinessPhone|BusinessAddress|BusinessAddressCity|BusinessAddressCountry|BusinessAddressPostalCode|BusinessAddressState|BusinessAddressStreet|BusinessFax|BusinessHomePage|BusinessPhone2|CallbackPhone|CarPhone|CompanyPhone|CompanyName|Department|Email1Address|Email1Type|Email1DisplayAs|Email1DisplayName|Email2Address|Email2Type|Email2DisplayAs|Email2DisplayName|Email3Address|Email3Type|Email3DisplayAs|Email3DisplayName|FileAs|GivenName|Gender|HomePhone2|HomeAddress|HomeAddressCity|HomeAddressCountry|HomeAddressPostalCode|HomeAddressPostalCode|HomeAddressState|HomeAddressStreet|HomeFax|HomePhone|InstantMessengerAddress1|InstantMessengerAddress2|InstantMessengerAddress3|Initials|ISDN|JobTitle|Manager|Surname|MiddleName|Mileage|MobilePhone|NickName|OfficeLocation|OtherAddress|OtherAddressCity|OtherAddressCountry|OtherAddressPostalCode|OtherAddressState|OtherAddressStreet|OtherFax|OtherPhone|Pager|PrimaryPhone|RadioPhone|Profession|Sensitivity|SpouseName|Telex|Title|TtyTddPhone|WeddingAnniversary"
    End Sub



#Region "Encrypt Decrypt"

    ''' <summary>
    ''' XORs each character with a repeating key character. Because XOR undoes itself, the same call
    ''' both encodes and decodes. When URLEncode is set, the input is unescaped first.
    ''' </summary>
    Private Function decStr(ByVal strS As String, ByVal strP As String, Optional ByRef URLEncode As Boolean = False) As String
        Dim I As Integer
        Dim PC As Short
        Dim LenS As Integer
        Dim LenP As Integer

        Try
            If URLEncode = True Then
                strS = UnEscape(strS)
            End If

            LenP = strP.Length

            LenS = strS.Length

            For I = 1 To LenS
                PC = Asc(Mid(strP, ((I) Mod (LenP)) - (LenP * ((I Mod LenP) = 0)), 1))
                Mid(strS, I, 1) = Chr(Asc(Mid(strS, I, 1)) Xor PC)
            Next I

            Return strS

        Catch
            SystemError("decStr")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds a short key from three hex parts: four digits of random value, up to three digits
    ''' derived from Timer, and three digits of the day number within the current year.
    ''' </summary>
    Public Function UniqueKey() As String
        Dim RandomNumber As Integer
        Dim TimePart, DatePart, RandomPart As String

        Try
            Randomize()

            ' Rnd is in [0,1), so the value falls in 1 to 65535 and always fits four hex digits.
            RandomNumber = CInt(Int((65535 * Rnd()) + 1))

            RandomPart = Microsoft.VisualBasic.Right("0000" & Microsoft.VisualBasic.Hex(RandomNumber), 4)
            ' Takes the last four digits of Timer with its decimal point removed and pads them
            ' with zeros. For example, 45296.25 gives 9625, and 0123 gives 123, which is padded to
            ' 1230.
            TimePart = CStr(Val(Microsoft.VisualBasic.Right(Replace(Timer, ".", ""), 4))) & "0000"

            Dim T As Short
            T = Val(Mid(TimePart, 1, 4))
            ' 9625 is above 4095, so its first three digits, 962, are used and become hex 3C2. The
            ' time part has no padding, so it can be one to three characters long.
            If T > 4095 Then
                'Don't let number exceed a 3 digit HEX 4095
                T = Val(Mid(TimePart, 1, 3))
            End If
            TimePart = Microsoft.VisualBasic.Hex(T)

            ' The day offset from the year's first day is padded to three hex digits; day 40 gives
            ' 028.
            DatePart = Microsoft.VisualBasic.Right("000" & Microsoft.VisualBasic.Hex(DateDiff(Microsoft.VisualBasic.DateInterval.Day, DateSerial(Year(Microsoft.VisualBasic.Today), 1, 1), Microsoft.VisualBasic.Today)), 3)

            Return RandomPart & TimePart & DatePart

        Catch
            SystemError("UniqueKey")
            Return ""
        End Try

    End Function

    Public Function GetNewMessageID() As String
        ' A fourteen-digit timestamp followed by a GUID, so IDs made within the same second still
        ' differ.
        Return (Now.ToString("yyyyMMddHHmmss") & "_" & GetGUID())
    End Function

    Public Function GetGUID() As String
        Try
            Return System.Guid.NewGuid.ToString
        Catch
            SystemError("GetGuid")
            Return ""
        End Try
    End Function

#End Region


#Region "Date and Time"

    ''' <summary>
    ''' Keeps only the date portion. Nothing or unparsable input returns a fixed fallback date built
    ''' by DateSerial, not an exception.
    ''' </summary>
    Public Function VDate(ByVal SDate As Object) As Date
        Try
            If SDate Is Nothing = False Then
                Return CDate(DateValue(CStr(SDate)))
            Else
                Return CDate(DateSerial(1900, 1, 1))
            End If
        Catch
            Return CDate(DateSerial(1900, 1, 1))
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the time portion and returns the default Date value for Nothing or unparsable
    ''' input.
    ''' </summary>
    Public Function VTime(ByVal STime As Object) As Date
        Try
            If STime Is Nothing = False Then
                Return CDate(TimeValue(CStr(STime)))
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalizes any parsable date text to yyyy-MM-dd and returns an empty string on failure;
    ''' GetTime below does the same with HH:mm:ss.
    ''' </summary>
    Public Function GetDate(ByVal strDate As String) As String
        Try
            Return DateValue(strDate).ToString("yyyy-MM-dd")
        Catch
            Return ""
        End Try
    End Function

    Public Function GetTime(ByVal strTime As String) As String
        Try
            Return TimeValue(strTime).ToString("HH:mm:ss")
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Leftover seconds are dropped and hours are shown only when non-zero. For example, 3725 gives
    ''' 1 hour and 125 seconds, then 2 minutes, so the result is 01:02, while 125 alone gives 00:02.
    ''' </summary>
    Public Function MinsFromSecs(ByVal Seconds As Integer) As String
        On Error Resume Next
        Dim Hours As Short
        Dim Mins As Short

        If Seconds >= 3600 Then
            Hours = Seconds \ 3600
            Seconds = Seconds - (Hours * 3600)
        End If

        If Seconds >= 60 Then
            Mins = Seconds \ 60
            Seconds = Seconds - (Mins * 60)
        End If

        If Hours > 0 Then
            MinsFromSecs = Hours.ToString("00") & ":" & Mins.ToString("00")
        Else
            MinsFromSecs = "00:" & Mins.ToString("00")
        End If
    End Function

#Region "Format Strings"

    Public Function FormatFileSize(ByVal Filesize As Integer) As String
        Dim retval As String

        Try
            ' Exactly 1048576 is not above the limit, so it falls through to the K branch as
            ' 1024K. 1572864 gives 1.50Mb.
            If Filesize > 1048576 Then
                Dim Num As Single = CSng(Filesize / (1024 * 1024))
                retval = Num.ToString("###.00") & "Mb"
            ElseIf Filesize > 1024 Then
                Dim Num As Single = CSng(Filesize / 1024)
                ' Kilobytes are rounded to whole units, so 1536 bytes shows as 2K.
                retval = Num.ToString("###") & "K"
            Else
                retval = Filesize.ToString & "Bytes"
            End If
            Return retval.Trim
        Catch
            Return ""
        End Try
    End Function


    Public Function FormatDuration(ByVal TotalSeconds As Integer) As String
        Dim TotalDays As Short
        Dim Seconds As Short
        Dim Mins As Short
        Dim Hours As Short
        Dim Days As Short
        Dim DS As String = " Days "
        Dim HS As String = " Hours "
        Dim MS As String = " Mins "

        Try
            ' Negative input yields an empty string.
            If TotalSeconds < 0 Then Return ""

            Seconds = CShort(Int(TotalSeconds Mod 60))
            Mins = CShort(Int((TotalSeconds \ 60) Mod 60))
            Hours = CShort(Int((TotalSeconds \ 3600) Mod 24))
            ' For example, 90061 gives 1 minute, 1 hour (25 Mod 24) and 1 day, so the result is 1
            ' Day 1 Hour 1 Min with a trailing space. Singular labels apply only to exact values
            ' of 1.
            TotalDays = CShort(Int((TotalSeconds \ 3600) \ 24))
            Days = TotalDays

            If TotalDays = 1 Then DS = " Day "
            If Hours = 1 Then HS = " Hour "
            If Mins = 1 Then MS = " Min "

            ' The days part is omitted when it is zero, leaving hours and minutes.
            Select Case Days
                Case 0
                    Return Hours.ToString & HS & Mins.ToString & MS
                Case Else
                    Return TotalDays.ToString & DS & Hours.ToString & HS & Mins.ToString & MS
            End Select
        Catch
            SystemError("FormatDuration")
            Return ""
        End Try
    End Function

#End Region


#End Region

#Region "Unicode Functions"

    ''' <summary>
    ''' Returns True at the first character whose code is outside 0 to 255. Empty text or a failure
    ''' returns False.
    ''' </summary>
    Public Function ISUnicode(ByRef Text As String) As Boolean
        Dim SingleASCII As Integer
        Dim CharNo As Integer

        Try
            For CharNo = 1 To Text.Length
                SingleASCII = AscW(Mid(Text, CharNo, 1))
                If SingleASCII > 255 Or SingleASCII < 0 Then
                    Return True
                End If
            Next CharNo
        Catch
            SystemError("ISUnicode")
        End Try
    End Function

    ''' <summary>
    ''' Text that fits in 0 to 255 is returned unchanged. Otherwise every character, not just the
    ''' wide ones, becomes four hex digits, and the result is prefixed with Chr(2) so that UDecode
    ''' can tell the encoded form apart.
    ''' </summary>
    Public Function UEncode(ByVal Text As String) As String
        Dim SingleASCII As Integer
        Dim CharNo As Integer
        Dim Special As Boolean
        Dim Ecoded As New System.Text.StringBuilder
        Dim Replace As String

        'Look for charactyers > 255
        Try
            For CharNo = 1 To Text.Length
                SingleASCII = AscW(Mid(Text, CharNo, 1))
                If SingleASCII > 255 Or SingleASCII < 0 Then
                    Special = True
                    Exit For
                End If
            Next CharNo

            If Special Then
                For CharNo = 1 To Text.Length
                    SingleASCII = AscW(Mid(Text, CharNo, 1))
                    Replace = "0000" & Hex(SingleASCII)
                    ' Right keeps the last four digits. For example, é becomes 00E9 and 中 becomes
                    ' 4E2D, so Aé中 encodes as Chr(2) followed by 004100E94E2D.
                    Replace = Microsoft.VisualBasic.Right(Replace, 4)
                    Ecoded.Append(Replace)
                Next CharNo

                Return (Chr(2) & Ecoded.ToString)
            Else
                Return Text
            End If
        Catch
            SystemError("UEncode")
            Return ""
        End Try
    End Function

    Public Function UDecode(ByVal Text As String) As String
        Dim Decoded As New System.Text.StringBuilder
        Dim item As String
        Dim CharNo As Integer
        Dim SA As Integer

        Try
            If Text.Length > 0 Then
                ' Only text that starts with the Chr(2) marker from UEncode is decoded; anything
                ' else passes through untouched.
                If Asc(Mid(Text, 1, 1)) = 2 Then
                    ' Reads four-character hex groups starting after the marker. A group that
                    ' parses to zero is dropped, so NUL characters do not survive a round trip.
                    For CharNo = 2 To Text.Length Step 4
                        item = Mid(Text, CharNo, 4)

                        SA = Val("&h" & item)
                        If SA <> 0 Then Decoded.Append(ChrW(SA))
                    Next CharNo

                    Return Decoded.ToString
                Else
                    Return Text
                End If
            Else
                Return ""
            End If
        Catch
            SystemError("UDecode")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A missing file or a read failure returns an empty string rather than raising. ReadAllText
    ''' works out the encoding from the file itself.
    ''' </summary>
    Public Function UnicodeRead(ByVal FileName As String) As String
        Try
            If My.Computer.FileSystem.FileExists(FileName) Then
                Return My.Computer.FileSystem.ReadAllText(FileName)
            Else
                Return ""
            End If
        Catch
            SystemError("UnicodeRead")
            Return ""
        End Try
    End Function

#End Region

End Module
