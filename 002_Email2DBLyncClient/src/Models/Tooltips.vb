Imports System.ComponentModel
Imports System.IO
Imports System.Windows

Namespace Models
''' <summary>
''' Captions and tooltips for the views, looked up by upper-cased key. The constructor loads them
''' once from ApplicationData\...\Languages\&lt;LANGUAGE&gt;.DCT. When that file is absent, the
''' built-in English defaults are used instead.
''' </summary>
Public Class Tooltips
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holds the display texts under upper-cased keys. It is Nothing until LoadDictionary runs, and
    ''' it can stay Nothing afterwards. For example, a language file that exists but has no lines
    ''' leaves it unset, because only reading a line or loading the defaults creates it.
    ''' </summary>
    Private objDict As Dictionary(Of String, String)
    ''' <summary>
    ''' Backing field for Language. The constructor never writes it, so Language reads Nothing until
    ''' a caller sets it.
    ''' </summary>
    Private m_Language As String

    ''' <summary>
    ''' Setting Language only raises its own event. It does not reload the dictionary or notify the
    ''' text properties, so the texts stay in the language passed to the constructor.
    ''' </summary>
    Public Property Language As String
        Set(value As String)
            m_Language = value
            ' The literal "Language" is the only property name this class itself ever passes to
            ' OnPropertyChanged.
            OnPropertyChanged("Language")
        End Set
        Get
            Return m_Language
        End Get
    End Property
    ''' <summary>
    ''' Every text property below passes its key to GetTipText. The key must match a dictionary key
    ''' once upper-cased, or the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property TipText_MainSettings_LyncDomain As String
        Get
            ' A binding reads this getter when the view first binds or when a change is raised for
            ' this name. Since the class raises no such change, the view keeps the text that was
            ' loaded when the instance was built.
            Return GetTipText("TipText_MainSettings_LyncDomain")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_LyncSignIn As String
        Get
            Return GetTipText("TipText_MainSettings_LyncSignIn")
        End Get
    End Property

    ''' <summary>
    ''' Like every getter here, this does a fresh dictionary lookup on each read. Nothing is cached
    ''' per property.
    ''' </summary>
    Public ReadOnly Property TipText_MainSettings_LyncPassword As String
        Get
            Return GetTipText("TipText_MainSettings_LyncPassword")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_CheckboxUM As String
        Get
            Return GetTipText("TipText_MainSettings_CheckboxUM")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_CheckboxMP As String
        Get
            Return GetTipText("TipText_MainSettings_CheckboxMP")
        End Get
    End Property
    ''' <summary>
    ''' The getter name, the string literal and the default key must all be spelled the same apart
    ''' from letter case. Otherwise the lookup misses and the view shows nothing.
    ''' </summary>
    Public ReadOnly Property TipText_MainSettings_Email2DBAccount As String
        Get
            Return GetTipText("TipText_MainSettings_Email2DBAccount")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_Email2DBTrigger As String
        Get
            Return GetTipText("TipText_MainSettings_Email2DBTrigger")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_GlobalFromEmailAddress As String
        Get
            Return GetTipText("TipText_MainSettings_GlobalFromEmailAddress")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_ReportEmailAddress As String
        Get
            Return GetTipText("TipText_MainSettings_ReportEmailAddress")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_MessagePollingInteval As String
        Get
            ' The key keeps the spelling "Inteval" in all three places: the property, this literal
            ' and the default entry. A translation file must use the same spelling, upper-cased,
            ' for the text to be found.
            Return GetTipText("TipText_MainSettings_MessagePollingInteval")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_TabUM As String
        Get
            Return GetTipText("TipText_MainSettings_TabUM")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_TabMP As String
        Get
            Return GetTipText("TipText_MainSettings_TabMP")
        End Get
    End Property
    Public ReadOnly Property TipText_MainSettings_CheckboxSavePass As String
        Get
            ' A tooltip for a checkbox shares the dictionary with labels and captions. The key
            ' prefix is the only thing that groups them.
            Return GetTipText("TipText_MainSettings_CheckboxSavePass")
        End Get
    End Property

    Public ReadOnly Property TipText_Login_EM2DBServer As String
        Get
            ' The login keys are looked up exactly like the main settings keys. A missing
            ' translation for any one of them returns Nothing for just that property.
            Return GetTipText("TipText_Login_EM2DBServer")
        End Get
    End Property
    Public ReadOnly Property TipText_Login_EM2DBUsername As String
        Get
            Return GetTipText("TipText_Login_EM2DBUsername")
        End Get
    End Property
    Public ReadOnly Property TipText_Login_EM2DBPassword As String
        Get
            Return GetTipText("TipText_Login_EM2DBPassword")
        End Get
    End Property

    Public ReadOnly Property TipText_Contacts_TestUM As String
        Get
            ' The two test tooltips pair with the Caption_Text_UM and Caption_Text_MP paragraphs
            ' further down.
            Return GetTipText("TipText_Contacts_TestUM")
        End Get
    End Property
    Public ReadOnly Property TipText_Contacts_TestMP As String
        Get
            Return GetTipText("TipText_Contacts_TestMP")
        End Get
    End Property
    Public ReadOnly Property TipText_Contacts_Okay As String
        Get
            Return GetTipText("TipText_Contacts_Okay")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_MessageFrom As String
        Get
            ' The message keys return short fragments in the defaults, not full sentences. Their
            ' meaning depends on the values they are joined with.
            Return GetTipText("TipText_Message_MessageFrom")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_ChangedTheirStatus As String
        Get
            ' The default is lower-case "changed their status", so the text reads as the middle of
            ' a sentence rather than its start.
            Return GetTipText("TipText_Message_ChangedTheirStatus")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_TheUser As String
        Get
            Return GetTipText("TipText_Message_TheUser")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_From As String
        Get
            Return GetTipText("TipText_Message_From")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_To As String
        Get
            ' The one-word defaults "From", "To" and "At" are separate keys, so each can be
            ' translated on its own.
            Return GetTipText("TipText_Message_To")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_At As String
        Get
            Return GetTipText("TipText_Message_At")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_LyncStatus As String
        Get
            Return GetTipText("TipText_Message_LyncStatus")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_MessageTestText1 As String
        Get
            ' The default for this key ends with "after", and MessageTestText2 defaults to
            ' "seconds". The two read as one sentence split around a number of seconds.
            Return GetTipText("TipText_Message_MessageTestText1")
        End Get
    End Property

    Public ReadOnly Property TipText_Message_MessageTestText2 As String
        Get
            Return GetTipText("TipText_Message_MessageTestText2")
        End Get
    End Property
    Public ReadOnly Property TipText_Message_MonitorTestText As String
        Get
            Return GetTipText("TipText_Message_MonitorTestText")
        End Get
    End Property

    Public ReadOnly Property Caption_Text_UM As String
        Get
            ' This returns a whole explanatory paragraph. A translated version must still fit on
            ' one line of the language file, because the reader takes exactly one entry per line.
            Return GetTipText("Caption_Text_UM")
        End Get
    End Property
    Public ReadOnly Property Caption_Text_MP As String
        Get
            Return GetTipText("Caption_Text_MP")
        End Get
    End Property

    Public ReadOnly Property Caption_GroupBox_TestUm As String
        Get
            ' "Caption_GroupBox_TestUm".ToUpper gives "CAPTION_GROUPBOX_TESTUM", the same key the
            ' defaults store for "Caption_GroupBox_TestUm". The mixed case in the property name
            ' therefore makes no difference to the lookup.
            Return GetTipText("Caption_GroupBox_TestUm")
        End Get
    End Property
    Public ReadOnly Property Caption_GroupBox_TestMp As String
        Get
            Return GetTipText("Caption_GroupBox_TestMp")
        End Get
    End Property

    Public ReadOnly Property Caption_Button_Test As String
        Get
            ' Button captions are plain single words in the defaults. A translation may be longer,
            ' and the dictionary places no limit on length.
            Return GetTipText("Caption_Button_Test")
        End Get
    End Property
    Public ReadOnly Property Caption_Button_Ok As String
        Get
            Return GetTipText("Caption_Button_Ok")
        End Get
    End Property
    Public ReadOnly Property Caption_Button_Save As String
        Get
            Return GetTipText("Caption_Button_Save")
        End Get
    End Property
    Public ReadOnly Property Caption_Button_Connect As String
        Get
            Return GetTipText("Caption_Button_Connect")
        End Get
    End Property
    Public ReadOnly Property Caption_Button_Cancel As String
        Get
            Return GetTipText("Caption_Button_Cancel")
        End Get
    End Property


    Public ReadOnly Property Caption_Label_LyncDomain As String
        Get
            ' The main settings labels have no trailing colon in their defaults, unlike the login
            ' labels further down.
            Return GetTipText("Caption_Label_LyncDomain")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_LyncSigninAddress As String
        Get
            Return GetTipText("Caption_Label_LyncSigninAddress")
        End Get
    End Property

    Public ReadOnly Property Caption_Label_LyncPassword As String
        Get
            Return GetTipText("Caption_Label_LyncPassword")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_SaveLyncPassword As String
        Get
            Return GetTipText("Caption_Label_SaveLyncPassword")
        End Get
    End Property

    ''' <summary>
    ''' This caption and the other main settings labels come from the same dictionary as the
    ''' tooltips. A language file therefore translates labels and tips together.
    ''' </summary>
    Public ReadOnly Property Caption_Label_LyncClientSettings As String
        Get
            Return GetTipText("Caption_Label_LyncClientSettings")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_ReportEmail As String
        Get
            Return GetTipText("Caption_Label_ReportEmail")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_FromEmail As String
        Get
            Return GetTipText("Caption_Label_FromEmail")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_AccTrigger As String
        Get
            Return GetTipText("Caption_Label_AccTrigger")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_Account As String
        Get
            Return GetTipText("Caption_Label_Account")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_EnableUM As String
        Get
            Return GetTipText("Caption_Label_EnableUM")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_EnableMP As String
        Get
            Return GetTipText("Caption_Label_EnableMP")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_PollingInt As String
        Get
            Return GetTipText("Caption_Label_PollingInt")
        End Get
    End Property

    ''' <summary>
    ''' The login labels carry their trailing colon inside the text itself, for example "Save
    ''' Password:". A translation supplies its own punctuation.
    ''' </summary>
    Public ReadOnly Property Caption_Label_LoginSavePass As String
        Get
            Return GetTipText("Caption_Label_LoginSavePass")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_LoginPassword As String
        Get
            Return GetTipText("Caption_Label_LoginPassword")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_LoginUsername As String
        Get
            Return GetTipText("Caption_Label_LoginUsername")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_LoginEm2DbServer As String
        Get
            Return GetTipText("Caption_Label_LoginEm2DbServer")
        End Get
    End Property

    Public ReadOnly Property Caption_Label_Login1 As String
        Get
            ' Login1 and Login2 are two separate texts, a short heading and a longer explanatory
            ' line, each looked up on its own.
            Return GetTipText("Caption_Label_Login1")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_Login2 As String
        Get
            Return GetTipText("Caption_Label_Login2")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_FindingYour As String
        Get
            Return GetTipText("Caption_Label_FindingYour")
        End Get
    End Property
    ''' <summary>
    ''' FindingYour and FoundYour are separate keys, so the waiting text and the finished text can
    ''' be translated independently.
    ''' </summary>
    Public ReadOnly Property Caption_Label_FoundYour As String
        Get
            Return GetTipText("Caption_Label_FoundYour")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_FindingContacts As String
        Get
            Return GetTipText("Caption_Label_FindingContacts")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_Found As String
        Get
            ' The defaults for Found and Contacts are single words. A view that builds a phrase
            ' from them has to supply the rest.
            Return GetTipText("Caption_Label_Found")
        End Get
    End Property
    Public ReadOnly Property Caption_Label_Contacts As String
        Get
            Return GetTipText("Caption_Label_Contacts")
        End Get
    End Property


    Public ReadOnly Property Caption_Dialog_Login As String
        Get
            ' A window title uses the same lookup as a label, and it gets Nothing when the key is
            ' absent from a loaded language file.
            Return GetTipText("Caption_Dialog_Login")
        End Get
    End Property

    Public ReadOnly Property Caption_Tab_LyncUM As String
        Get
            ' The tab captions are distinct from the tab tooltips TipText_MainSettings_TabUM and
            ' TabMP, and each pair must be translated separately.
            Return GetTipText("Caption_Tab_LyncUM")
        End Get
    End Property

    Public ReadOnly Property Caption_Tab_LyncMP As String
        Get
            Return GetTipText("Caption_Tab_LyncMP")
        End Get
    End Property

    ''' <summary>
    ''' The order matters. CreateDCT dumps whatever LoadDictionary left in objDict, so when a
    ''' language file was found, the dump holds that file's entries rather than the defaults.
    ''' </summary>
    Public Sub New(language As String)
        ' The constructor's argument goes straight to the loader and is not copied into Language.
        LoadDictionary(language)
        CreateDCT()
    End Sub

    ''' <summary>
    ''' The key is upper-cased before lookup. A missing key throws, and so does a dictionary that
    ''' was never created. Both exceptions are swallowed, so callers get Nothing instead of an
    ''' error.
    ''' </summary>
    Private Function GetTipText(tipIndex As String) As String
        Try
            ' Tracing one lookup: GetTipText("Caption_Button_Ok") looks up "CAPTION_BUTTON_OK",
            ' which returns "Ok" with the defaults loaded. A Nothing tipIndex would also throw
            ' here and be caught, but every caller passes a literal.
            Return objDict(tipIndex.ToUpper)
        Catch ex As Exception
        End Try
        ' Reached only after a caught exception, because a successful lookup returns from inside
        ' the Try.
        Return Nothing
    End Function

    ''' <summary>
    ''' The default "default" maps to DEFAULT.DCT, the same file CreateDCT writes.
    ''' </summary>
    Private Sub LoadDictionary(Optional language As String = "default")
        ' The path is rebuilt on each call from the roaming ApplicationData folder plus fixed
        ' subfolders. CreateDCT builds the same path on its own, so the two must be kept in step.
        Dim strPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient\Languages"
        ' language.ToUpper runs outside the Try. A Nothing language therefore throws out of the
        ' constructor instead of showing the warning below.
        Dim strLanguageFile As String = strPath & "\" & (language.ToUpper & ".DCT")
        ' Both readers are declared outside the Try so the Finally block can close whichever was
        ' opened, even when reading stops partway.
        Dim objReader As StreamReader = Nothing
        Dim objReaderStream As FileStream = Nothing
        ' Every failure inside this block ends in the single warning dialog below. That includes
        ' an unreadable file and a key that appears twice.
        Try
            Dim strCurrentLine As String
            Dim strSplitLine() As String

            'Does the Dictionary directory exist
            If Not Directory.Exists(strPath) Then : LoadDictionaryDefaults() : End If

            'Does the Dictionary file exist
            If File.Exists(strLanguageFile) Then
                'Create a new dictionary object
                objReaderStream = New FileStream(strLanguageFile, FileMode.Open, FileAccess.Read)
                ' Once a file is read, the defaults are not merged in. Any key the file omits
                ' returns Nothing.
                objReader = New StreamReader(objReaderStream)

                'Read the stream line by line
                Do While Not objReader.EndOfStream
                    ' ReadLine strips the line ending, so the text after the tab carries no
                    ' trailing CR or LF. The StreamReader uses its default decoding, with UTF-8
                    ' unless the file has a byte order mark saying otherwise.
                    strCurrentLine = objReader.ReadLine
                    strSplitLine = Split(strCurrentLine, vbTab)

                    'If the dictionary is not instanced. Create a new one
                    If objDict Is Nothing Then objDict = New Dictionary(Of String, String)

                    'Add the item to the dictionary if it's not a comment line
                    If InStr(1, strCurrentLine, "/*") = 0 AndAlso strSplitLine.Length > 1 Then : objDict.Add(strSplitLine(0), strSplitLine(1)) : End If
                Loop

                'Close the stream
                objReader.Close()
                ' Closing the reader already closes the FileStream beneath it. This call and the
                ' Finally calls repeat a close that has already happened, which these stream types
                ' allow.
                objReaderStream.Close()
            Else
                ' When no file exists for the requested language, the built-in texts are used. If
                ' the folder was also missing, this second call replaces the dictionary the first
                ' call built with an identical one.
                LoadDictionaryDefaults()
            End If
        Catch ex As Exception
            ' This only warns. The defaults are not loaded, so objDict keeps whatever was added
            ' before the failure.
            MessageBox.Show("Unable to load language file '" & (language.ToUpper & ".DCT") & "'", "Load Dictionary Error", MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            ' This runs on success and on failure alike, so the file handle is released even when
            ' a bad line stops the read.
            If objReader IsNot Nothing Then objReader.Close()
            If objReaderStream IsNot Nothing Then objReaderStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This replaces any existing dictionary. Keys are upper-cased here to match GetTipText.
    ''' CreateDCT writes them as stored, so a translation made from the dump already has matching
    ''' keys.
    ''' </summary>
    Private Sub LoadDictionaryDefaults()
        'Instance a new dictionary object
        objDict = New Dictionary(Of String, String)

        'Populate the dictionary with the offical defaults
        objDict.Add("TipText_Login_EM2DBServer".ToUpper, "Enter or select from the dropdown list, your 'Email2DB' server (Hostname or IP Address).")
        ' Each default key appears once. Add throws on a repeat, and because this method runs
        ' inside LoadDictionary's Try, a repeat would show up as the load warning.
        objDict.Add("TipText_Login_EM2DBUsername".ToUpper, "Enter your 'Email2DB' username.")
        objDict.Add("TipText_Login_EM2DBPassword".ToUpper, "Enter your 'Email2DB' password.")
        objDict.Add("TipText_MainSettings_LyncDomain".ToUpper, "Enter your 'Microsoft Lync' domain.")
        objDict.Add("TipText_MainSettings_LyncSignIn".ToUpper, "Enter your 'Microsoft Lync' sign-in address.")
        objDict.Add("TipText_MainSettings_LyncPassword".ToUpper, "Enter your 'Microsoft Lync' password.")
        objDict.Add("TipText_MainSettings_CheckboxUM".ToUpper, "Check this box to enable 'Lync User Monitoring' for this Email2DB Lync Client.")
        objDict.Add("TipText_MainSettings_CheckboxMP".ToUpper, "Check this box to enable 'Email2DB Message Processing to send Lync Instant Messages' for this Email2DB Lync Client.")
        objDict.Add("TipText_MainSettings_Email2DBAccount".ToUpper, "Enter or select from the dropdown list, a valid Email2DB account to use with this Email2DB Lync Client.")
        objDict.Add("TipText_MainSettings_Email2DBTrigger".ToUpper, "Enter or select from the dropdown list, a valid Email2DB trigger to use with this Email2DB Lync Client.")
        objDict.Add("TipText_MainSettings_GlobalFromEmailAddress".ToUpper, "Enter the email address to be used by the Email2DB trigger for this Email2DB Lync Client. Leave this blank to use the email address of the user that changed status.")
        objDict.Add("TipText_MainSettings_ReportEmailAddress".ToUpper, "Enter the email address to be used for recognising trigger entries within Email2DB from this Email2DB Lync Client. Leave this blank to use the logged in user's email address.")
        objDict.Add("TipText_MainSettings_MessagePollingInteval".ToUpper, "Enter the interval at which this Email2DB Lync Client checks Email2DB for messages ready to process.")
        objDict.Add("TipText_MainSettings_TabUM".ToUpper, "Settings to configure the 'User Monitoring' for this Email2DB Lync Client. This will detect user status changes on your 'Microsoft Lync Domain'")
        objDict.Add("TipText_MainSettings_TabMP".ToUpper, "Settings to configure the 'Email2DB Lync Message Processing' for this Email2DB Lync Client. This will detect messages ready to process and convert into a 'Microsoft Lync' Instant Message")
        objDict.Add("TipText_MainSettings_CheckboxSavePass".ToUpper, "Check this box to save your Lync Password for this Email2DB Lync Client.")
        objDict.Add("TipText_Contacts_TestUM".ToUpper, "Test the Lync User Monitoring Settings.")
        objDict.Add("TipText_Contacts_TestMP".ToUpper, "Test the Email2DB Lync Message Processing Settings.")
        objDict.Add("TipText_Contacts_Okay".ToUpper, "Minimize window to the system tray.")


        ' The message defaults are sentence pieces such as "Message from" and "The user". They
        ' only make sense once joined with names, states and times.
        objDict.Add("TipText_Message_MessageFrom".ToUpper, "Message from")
        objDict.Add("TipText_Message_ChangedTheirStatus".ToUpper, "changed their status")
        objDict.Add("TipText_Message_TheUser".ToUpper, "The user")
        objDict.Add("TipText_Message_From".ToUpper, "From")
        objDict.Add("TipText_Message_To".ToUpper, "To")
        objDict.Add("TipText_Message_At".ToUpper, "At")
        objDict.Add("TipText_Message_MessageTestText1".ToUpper, "Testing 'Message Processing' for the current settings. A 'Lync' message should appear after")
        objDict.Add("TipText_Message_MessageTestText2".ToUpper, "seconds")
        objDict.Add("TipText_Message_MonitorTestText".ToUpper, "Testing 'Monitoring' for the current settings")

        ' These two entries hold long paragraphs, not captions. They show that a text may run to
        ' any length as long as it stays on a single line.
        objDict.Add("Caption_Text_UM".ToUpper, "This will set this client's status to busy for a few seconds and then change it back to it's original state. The change in status should be received by Email2DB and be present in the processed triggers log.")
        objDict.Add("Caption_Text_MP".ToUpper, "This will create a message to process in Email2DB and then do a check for messages ready for the Lync Client to process. A popup for the Lync Message will appear if successful.")

        ' The keys are upper-cased here, so the "Um" and "Mp" spelling in the source has no
        ' effect. Lookup and storage both end up as "CAPTION_GROUPBOX_TESTUM" and
        ' "CAPTION_GROUPBOX_TESTMP".
        objDict.Add("Caption_GroupBox_TestUm".ToUpper, "Test User Status Monitoring Changes")
        objDict.Add("Caption_GroupBox_TestMp".ToUpper, "Test Email2DB Lync Message Processing")

        objDict.Add("Caption_Button_Test".ToUpper, "Test")
        objDict.Add("Caption_Button_Ok".ToUpper, "Ok")
        objDict.Add("Caption_Button_Save".ToUpper, "Save")
        objDict.Add("Caption_Button_Connect".ToUpper, "Connect")
        objDict.Add("Caption_Button_Cancel".ToUpper, "Cancel")

        objDict.Add("Caption_Label_LyncDomain".ToUpper, "Lync Domain")
        objDict.Add("Caption_Label_LyncSigninAddress".ToUpper, "Lync Sign-in Address")
        objDict.Add("Caption_Label_LyncPassword".ToUpper, "Lync Password")
        objDict.Add("Caption_Label_SaveLyncPassword".ToUpper, "Save Lync Password")
        objDict.Add("Caption_Label_LyncClientSettings".ToUpper, "Email2DB Lync Client Settings")
        objDict.Add("Caption_Label_ReportEmail".ToUpper, "Email2DB Report Email Address")
        objDict.Add("Caption_Label_FromEmail".ToUpper, "'From' Email Address For Trigger")
        objDict.Add("Caption_Label_AccTrigger".ToUpper, "Email2DB Account Trigger")
        objDict.Add("Caption_Label_Account".ToUpper, "Email2DB Account Name")
        objDict.Add("Caption_Label_EnableUM".ToUpper, "Enable Lync User Monitoring")
        objDict.Add("Caption_Label_EnableMP".ToUpper, "Enable Lync Message Processing")
        objDict.Add("Caption_Label_PollingInt".ToUpper, "Message Polling Interval")

        ' Unlike the main settings labels, these login labels include the colon as part of the
        ' text.
        objDict.Add("Caption_Label_LoginSavePass".ToUpper, "Save Password:")
        objDict.Add("Caption_Label_LoginPassword".ToUpper, "Password:")
        objDict.Add("Caption_Label_LoginUsername".ToUpper, "User Name:")
        objDict.Add("Caption_Label_LoginEm2DbServer".ToUpper, "Email2DB Server:")

        objDict.Add("Caption_Label_Login1".ToUpper, "Login To Email2DB")
        objDict.Add("Caption_Label_Login2".ToUpper, "Enter your login details to connect to the Email2DB Server")
        objDict.Add("Caption_Label_FindingYour".ToUpper, "Finding Your Contact Details - Please wait...")
        objDict.Add("Caption_Label_FoundYour".ToUpper, "Found Your Contact Details")
        objDict.Add("Caption_Label_FindingContacts".ToUpper, "Finding Contacts - Please wait...")
        objDict.Add("Caption_Label_Found".ToUpper, "Found")
        objDict.Add("Caption_Label_Contacts".ToUpper, "Contacts")

        ' A dialog title is stored and looked up the same way as any other caption.
        objDict.Add("Caption_Dialog_Login".ToUpper, "Email2DB Lync Client - Connect To Email2DB Server")

        objDict.Add("Caption_Tab_LyncUM".ToUpper, "Lync User Monitoring")
        objDict.Add("Caption_Tab_LyncMP".ToUpper, "Lync Message Processing")

    End Sub

    ''' <summary>
    ''' Writes DEFAULT.DCT from the current dictionary when "-dumpdct" appears on the command line,
    ''' in any letter case. Without the switch it does nothing. It runs from every Tooltips
    ''' constructor, so each new instance rewrites the file.
    ''' </summary>
    Public Sub CreateDCT()
        ' The file is written to the same folder LoadDictionary reads from. The dump always goes
        ' to DEFAULT.DCT, whatever language the instance loaded.
        Dim strPath As String = (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Seldelio Software\Email2DBLyncClient\Languages")
        Dim strDefaultDct As String = (strPath & "\DEFAULT.DCT")

        'Read the command line arguments
        Dim arrCmdLineArgs() As String = Environment.GetCommandLineArgs

        'Dump this dictionary to create a template .DCT language file object
        If arrCmdLineArgs.Length > 0 Then
            ' Element 0 is the executable path. It is scanned too but never matches the switch.
            ' Each occurrence of the switch writes the file again.
            For intI As Integer = 0 To UBound(arrCmdLineArgs)
                ' ToLower makes the match ignore case, so "-DumpDCT" lowers to "-dumpdct" and
                ' matches. The switch must be a separate argument, so "-dumpdct=1" does not match.
                Select Case arrCmdLineArgs(intI).ToLower
                    Case "-dumpdct"
                        ' Any failure ends the scan silently, with no message. That includes a
                        ' Nothing dictionary left by an empty language file.
                        Dim objWriter As StreamWriter = Nothing
                        ' The Try wraps each dump on its own, but the Catch leaves the whole loop.
                        ' A failed dump therefore stops any later repeats of the switch.
                        Try

                            'Check the path
                            If Not Directory.Exists(strPath) Then Directory.CreateDirectory(strPath)
                            ' The existing DEFAULT.DCT is deleted before writing. When the
                            ' language was "default", that file has already been read into
                            ' objDict, so its entries are written back out.
                            If File.Exists(strDefaultDct) Then File.Delete(strDefaultDct)

                            'Create The .DCT File
                            objWriter = New StreamWriter(strDefaultDct)
                            objWriter.WriteLine("/* ------------------------------------------------------------------------------------------------ ")
                            objWriter.WriteLine("/* -   Default Language Dictionary File For Email2DBLyncClient (C) Seldelio Software Limited 2014   - ")
                            objWriter.WriteLine("/* -                                                                                              - ")
                            objWriter.WriteLine("/* -   Please use this as a template for your translations and store the translated file as       - ")
                            objWriter.WriteLine("/* -   DEFAULT.DCT in this file's location.                                                       - ")
                            objWriter.WriteLine("/* -                                                                                              - ")
                            objWriter.WriteLine("/* -   Format for text is 'Keyname -> TAB -> String to appear' (Without -> between and ')         - ")
                            objWriter.WriteLine("/* -   Comment lines are preceeded by /*                                                          - ")
                            objWriter.WriteLine("/* -                                                                                              - ")
                            objWriter.WriteLine("/* ------------------------------------------------------------------------------------------------ ")

                            objWriter.WriteLine("/* This file was created on " & FormatDateTime(DateTime.UtcNow, DateFormat.GeneralDate))

                            ' This blank line has no tab, so the reader skips it.
                            objWriter.WriteLine("")
                            'Dump the current dictionary (With defaults loaded) to a text file
                            For Each strKey As String In (From k In objDict Select k.Key)
                                objWriter.WriteLine(strKey & vbTab & objDict(strKey))
                            Next
                            'Finish writing text
                            objWriter.Flush()
                            ' Closing here releases the file before the next argument is checked.
                            ' The Finally block then repeats a close that has no further effect.
                            objWriter.Close()
                        Catch ex As Exception
                            'Unable To Write The DCT File
                            Exit For
                        Finally
                            ' This runs after the Exit For in the Catch as well, so a failed write
                            ' still releases DEFAULT.DCT.
                            If objWriter IsNot Nothing Then objWriter.Close()
                        End Try
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Views binding to a Tooltips object subscribe here. Within this class, only the Language
    ''' setter raises it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(name As String)
        ' The name is passed through unchecked, so a mistyped name raises an event that no binding
        ' responds to.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

End Class
End Namespace
