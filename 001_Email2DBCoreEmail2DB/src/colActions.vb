''' <summary>
''' Holds the ordered list of action objects for one account trigger, each keyed by its own ID so it
''' can be reached by 1-based position or by key. Actions are built from XML: the text between the
''' first &lt;Class&gt; tags is mapped by NewObject to a concrete action class, which then receives
''' the XML and is appended, or is inserted before or after an existing action. Structural queries
''' walk the list in position order and treat the class names If/EndIf and ForEach/NextLoop as
''' opening and closing markers to compute nesting depth, enclosing block IDs and whether blocks are
''' balanced. Most methods trap errors and report them through SystemError; the functions among them
''' then return Nothing, "", 0 or False rather than raising. The variable-name lists recurse into
''' the action lists of snippets referenced by Include actions.
''' </summary>
Public Class colActions
    Implements IEnumerable

    ''' <summary>
    ''' Keyed by each action's ID, so IDs must be unique; adding a second action with an existing ID
    ''' raises, which the adding methods trap and turn into a Nothing result.
    ''' </summary>
    Private Collection As New Collection
    Private myParent As clsAccountTrigger

    Public SelectedActionID As String
    Public Dirty As Boolean

    Public Property Parent() As clsAccountTrigger
        Get
            Return (myParent)
        End Get
        Set(ByVal AcctRule As clsAccountTrigger)
            ' Only the first assignment takes effect; later sets, including setting Nothing, are
            ' ignored, so the owning trigger cannot be changed once attached.
            If myParent Is Nothing Then
                myParent = AcctRule
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enumeration follows position order, which the block-nesting methods rely on.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = Collection.GetEnumerator
    End Function

    Public Function Add(ByRef ThisItem As Object) As Object
        On Error GoTo ProcError

        ' ThisItem.ID is late-bound; an object without an ID member, or one whose ID is already a
        ' key, raises here and the method returns Nothing.
        Collection.Add(ThisItem, ThisItem.ID)
        Add = ThisItem
        Exit Function

ProcError:
        SystemError("colActions.Add", "")
        Add = Nothing
    End Function

    Public Function AddAfter(ByRef NewAction As Object, ByVal AfterID As String) As Object
        On Error GoTo ProcError

        ' ActionNoFromID returns 0 when the reference ID is absent, so nothing is inserted and
        ' Nothing comes back without an error being reported.
        If ActionNoFromID(AfterID) > 0 Then
            ' The fourth argument of Collection.Add is the After key, so the new action lands
            ' directly behind the reference action.
            Collection.Add(NewAction, NewAction.ID, , AfterID)
            AddAfter = NewAction
        Else
            AddAfter = Nothing
        End If

        Exit Function

ProcError:
        SystemError("colActions.AddAfter", "")
        AddAfter = Nothing
    End Function

    Public Function AddBefore(ByRef NewAction As Object, ByVal BeforeID As String) As Object
        On Error GoTo ProcError

        ' Same guard as AddAfter: an unknown reference ID yields Nothing and leaves the list
        ' unchanged.
        If ActionNoFromID(BeforeID) > 0 Then
            ' The third argument of Collection.Add is the Before key, placing the new action
            ' directly ahead of the reference action.
            Collection.Add(NewAction, NewAction.ID, BeforeID)
            AddBefore = NewAction
        Else
            AddBefore = Nothing
        End If

        Exit Function

ProcError:
        SystemError("colActions.AddBefore", "")
        AddBefore = Nothing
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = Collection.Count
        End Get
    End Property

    ''' <summary>
    ''' The Integer overload removes by 1-based position; the String overload below removes by ID
    ''' key.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Collection.Remove(Index)
    End Sub

    Public Sub Remove(ByVal Index As String)
        Collection.Remove(Index)
    End Sub

    ''' <summary>
    ''' The Integer overload reads by 1-based position; the String overload below reads by ID key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String) As Object
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    'Index can be String or number
    Public Function ItemType(ByVal Index As Object) As String
        On Error GoTo ProcError

        ' Positions are 1-based. Anything outside 1 to Count gives "". An unknown key gives "".
        If TypeOf Index Is String Then
            ' Contains tests the key, so a string index is always taken as an action ID, even when
            ' it holds digits.
            If Collection.Contains(Index) Then
                ItemType = Collection.Item(Index).ClassName
            Else
                ItemType = ""
            End If
        ElseIf Index <= Collection.Count And Index > 0 Then
            ItemType = Collection.Item(Index).ClassName
        Else
            ItemType = ""
        End If
        Exit Function

ProcError:
        SystemError("colActions.ItemType", "")
        ItemType = ""
    End Function

    ''' <summary>
    ''' Returns the new action, or Nothing when the XML has no &lt;Class&gt; element, names an
    ''' unknown class, or the action cannot be added.
    ''' </summary>
    Public Function AddXML(ByRef XML As String) As Object
        Dim ClassName As String
        Dim NewItem As Object

        On Error GoTo ProcError

        ClassName = ExtractClassName(XML)

        ' An empty result covers both a missing <Class> element and an empty one such as
        ' <Class></Class>.
        If ClassName.Length > 0 Then
            ' For an unknown class name NewObject returns Nothing, so the XML assignment below
            ' raises and control goes to ProcError, reporting a second error.
            NewItem = NewObject(ClassName)
            NewItem.XML = XML

            ' The ID used as the key is read only after the XML has been assigned to the new
            ' action.
            Collection.Add(NewItem, NewItem.ID)
            AddXML = NewItem
        Else
            AddXML = Nothing
        End If

        Exit Function

ProcError:
        SystemError("colActions.AddXML", "")
        AddXML = Nothing
    End Function

    ''' <summary>
    ''' Maps a class name to a new action instance; comparison is on the lower-cased name, so
    ''' "ForEach" and "foreach" both give clsActionForEach. Unknown names are reported and give
    ''' Nothing.
    ''' </summary>
    Public Function NewObject(ByVal ClassName As String) As Object
        Dim SmallFName As String

        On Error GoTo ProcError

        SmallFName = ClassName.ToLower

        If SmallFName = "addkeywords" Then
            NewObject = New clsActionDBKeywords
        ElseIf SmallFName = "amazon" Then
            NewObject = New clsActionDBAmazon
        ElseIf SmallFName = "attachments" Then
            NewObject = New clsActionAttach
        ElseIf SmallFName = "azure" Then
            NewObject = New clsActionAZ
        ElseIf SmallFName = "azureblob" Then
            NewObject = New clsActionAzureBlob
        ElseIf SmallFName = "azuretable" Then
            NewObject = New clsActionAzureTable
        ElseIf SmallFName = "com" Then
            NewObject = New clsActionCOM
        ElseIf SmallFName = "comment" Then
            NewObject = New clsActionComment
        ElseIf SmallFName = "crm" Then
            NewObject = New clsActionCRM
        ElseIf SmallFName = "crmupdate.msd" Or SmallFName = "crmupdate.sfdc" Or SmallFName = "crmupdate" Then
            NewObject = New clsActionCRMUpdate
            If Right(ClassName.ToLower, 3) = "msd" Then
                NewObject.CRMType = "MSD"
            ElseIf Right(ClassName.ToLower, 4) = "sfdc" Then
                NewObject.CRMType = "SFDC"
            End If
        ElseIf SmallFName = "crmget.msd" Or SmallFName = "crmget.sfdc" Or SmallFName = "crmget" Then
            NewObject = New clsActionCRMGet
            If Right(ClassName.ToLower, 3) = "msd" Then
                NewObject.CRMType = "MSD"
            ElseIf Right(LCase(ClassName), 4) = "sfdc" Then
                NewObject.CRMType = "SFDC"
            End If
        ElseIf SmallFName = "crmattach.msd" Or SmallFName = "crmattach.sfdc" Or SmallFName = "crmattach" Then
            NewObject = New clsActionCRMAttach
            If Right(ClassName.ToLower, 3) = "msd" Then
                NewObject.CRMType = "MSD"
            ElseIf Right(ClassName.ToLower, 4) = "sfdc" Then
                NewObject.CRMType = "SFDC"
            End If
        ElseIf SmallFName = "csv" Then
            NewObject = New clsActionCSV
        ElseIf SmallFName = "databaselookup" Then
            NewObject = New clsActionDBLookup
        ElseIf SmallFName = "databaseupdate" Then
            NewObject = New clsActionDB
        ElseIf SmallFName = "databasecommand" Then
            NewObject = New clsActionDBCommand
        ElseIf SmallFName = "databaseupdatecustom" Then
            NewObject = New clsActionDBCustom
        ElseIf SmallFName = "databasestream" Then
            NewObject = New clsActionDBStream
        ElseIf SmallFName = "dns" Then
            NewObject = New clsActionDNS
        ElseIf SmallFName = "dropboxdownload" Then
            NewObject = New clsActionDropboxGet
        ElseIf SmallFName = "dropboxupload" Then
            NewObject = New clsActionDropboxUp
        ElseIf SmallFName = "exchangeadd" Then
            NewObject = New clsActionExAdd
        ElseIf SmallFName = "exchangeappointment" Then
            NewObject = New clsActionExAppoint
        ElseIf SmallFName = "exchangecontact" Then
            NewObject = New clsActionExContact
        ElseIf SmallFName = "exchangeimadd" Then
            NewObject = New clsActionExIMAdd
        ElseIf SmallFName = "exchangeimgroup" Then
            NewObject = New clsActionExIMGroup
        ElseIf SmallFName = "exchangeimsend" Then
            NewObject = New clsActionExIMSend
        ElseIf SmallFName = "exchangejunk" Then
            NewObject = New clsActionExJunk
        ElseIf SmallFName = "exchangenote" Then
            NewObject = New clsActionExNote
        ElseIf SmallFName = "exchangemove" Then
            NewObject = New clsActionExMove
        ElseIf SmallFName = "exchangeoutofoffice" Then
            NewObject = New clsActionExOOFS
        ElseIf SmallFName = "exchangetask" Then
            NewObject = New clsActionExTask
        ElseIf SmallFName = "excel" Then
            NewObject = New clsActionExcel
        ElseIf SmallFName = "facebook" Then
            NewObject = New clsActionFacebook
        ElseIf SmallFName = "fileops" Then
            NewObject = New clsActionFileOps
        ElseIf SmallFName = "foreach" Then
            NewObject = New clsActionForEach
        ElseIf SmallFName = "forward" Then
            NewObject = New clsActionForward
        ElseIf SmallFName = "ftp" Then
            NewObject = New clsActionFTP
        ElseIf SmallFName = "geoip" Then
            NewObject = New clsActionGeoIP
        ElseIf SmallFName = "googledrivedownload" Then
            NewObject = New clsActionGoogleGet
        ElseIf SmallFName = "googledriveupload" Then
            NewObject = New clsActionGoogleUpload
        ElseIf SmallFName = "include" Then
            NewObject = New clsActionInclude

        ElseIf SmallFName = "httpdownload" Then
            NewObject = New clsActionHTTPDownload
        ElseIf SmallFName = "httpget" Then
            NewObject = New clsActionHTTPGet
        ElseIf SmallFName = "httppost" Then
            NewObject = New clsActionHTTPPost
        ElseIf SmallFName = "httpsoap" Then
            NewObject = New clsActionHTTPSoap
        ElseIf SmallFName = "jsonget" Then
            NewObject = New clsActionJSONGet

        ElseIf SmallFName = "logical" Or SmallFName = "if" Or SmallFName = "else" Or SmallFName = "endif" Or SmallFName = "end" Or SmallFName = "label" Or SmallFName = "goto" Or SmallFName = "nextloop" Or SmallFName = "exitloop" Then
            NewObject = New clsActionLogical
            Select Case ClassName.ToLower
                Case "if"
                    NewObject.LogicalType = ActionLogicalType.IFLogical
                Case "else"
                    NewObject.LogicalType = ActionLogicalType.ElseLogical
                Case "endif"
                    NewObject.LogicalType = ActionLogicalType.EndifLogical
                Case "end"
                    NewObject.LogicalType = ActionLogicalType.EndLogical
                Case "label"
                    NewObject.LogicalType = ActionLogicalType.LabelLogical
                Case "goto"
                    NewObject.LogicalType = ActionLogicalType.GotoLogical
                Case "nextloop"
                    NewObject.LogicalType = ActionLogicalType.LoopNext
                Case "exitloop"
                    NewObject.LogicalType = ActionLogicalType.LoopExit
            End Select

        ElseIf SmallFName = "jabber" Then
            NewObject = New clsActionJabber
        ElseIf SmallFName = "ldapsearch" Then
            NewObject = New clsActionLDAPSearch
        ElseIf SmallFName = "ldapupdate" Then
            NewObject = New clsActionLDAPUpdate
        ElseIf SmallFName = "linkedin" Then
            NewObject = New clsActionLinkedIn
        ElseIf SmallFName = "message" Then
            NewObject = New clsActionMSG
        ElseIf SmallFName = "messagefile" Then
            NewObject = New clsActionMSGFile
        ElseIf SmallFName = "outlookcontact" Then
            NewObject = New clsActionOutlook
        ElseIf SmallFName = "passto" Then
            NewObject = New clsActionPassTo
        ElseIf SmallFName = "popup" Then
            NewObject = New clsActionPopup
        ElseIf SmallFName = "print" Then
            NewObject = New clsActionPrint
        ElseIf SmallFName = "quickbooks" Then
            NewObject = New clsActionDBQB
        ElseIf SmallFName = "replace" Then
            NewObject = New clsActionReplace
        ElseIf SmallFName = "report" Then
            NewObject = New clsActionReport
        ElseIf SmallFName = "run" Then
            NewObject = New clsActionRun
        ElseIf SmallFName = "saveaspdf" Then
            NewObject = New clsActionSaveAsPDF
        ElseIf SmallFName = "s3upload" Then
            NewObject = New clsActionS3Upload
        ElseIf SmallFName = "script" Then
            NewObject = New clsActionScript
        ElseIf SmallFName = "sendtcp" Then
            NewObject = New clsActionSocketSend
        ElseIf SmallFName = "service" Then
            NewObject = New clsActionService
        ElseIf SmallFName = "set" Then
            NewObject = New clsActionSetVariable
        ElseIf SmallFName = "sharepointgetitem" Then
            NewObject = New clsActionSPGetItem
        ElseIf SmallFName = "sharepointupdateitem" Then
            NewObject = New clsActionSPUpdateItem
        ElseIf SmallFName = "sharepointupload" Then
            NewObject = New clsActionSPUpload
        ElseIf SmallFName = "skydrivedownload" Then
            NewObject = New clsActionSkyGet
        ElseIf SmallFName = "skydriveupload" Then
            NewObject = New clsActionSkyUpload
        ElseIf SmallFName = "sms" Then
            NewObject = New clsActionSMS
        ElseIf SmallFName = "textfile" Then
            NewObject = New clsActionText
        ElseIf SmallFName = "translate" Then
            NewObject = New clsActionTranslate
        ElseIf SmallFName = "translatedetect" Then
            NewObject = New clsActionTLDetect
        ElseIf SmallFName = "translatespeak" Then
            NewObject = New clsActionTLSpeak
        ElseIf SmallFName = "twitter" Then
            NewObject = New clsActionTwitter
        ElseIf SmallFName = "updatetoken" Then
            NewObject = New clsActionDBToken
        ElseIf SmallFName = "validation" Then
            NewObject = New clsActionValidation
        ElseIf SmallFName = "vcal" Then
            NewObject = New clsActionVCal
        ElseIf SmallFName = "webdav" Then
            NewObject = New clsActionWebDav
        Else
            ' Reaching here means no branch matched; the offending name goes into the error text
            ' and the caller gets Nothing.
            SystemError("colActions.NewObject: No Object For: " & ClassName, "")
            NewObject = Nothing
        End If

        Exit Function

ProcError:
        SystemError("colActions.NewObject", "")
        NewObject = Nothing
    End Function

    ''' <summary>
    ''' Returns the text between the first "&lt;Class&gt;" and the next "&lt;/Class&gt;", or "" when
    ''' either tag is missing.
    ''' </summary>
    Private Function ExtractClassName(ByRef XML As String) As String
        Dim i As Integer
        Dim i2 As Integer
        '<Class> tags are case sensitive
        On Error GoTo ProcError
        i = InStr(1, XML, "<Class>")
        If i > 0 Then
            ' Searching from i + 1 finds the closing tag after the opening one, not an earlier
            ' stray one.
            i2 = InStr(i + 1, XML, "</Class>")
            If i2 > 0 Then
                ' InStr is 1-based and "<Class>" is 7 characters, so i + 7 is the first character
                ' of the name. Example: for "<Class>Set</Class>", i = 1, the name starts at 8, i2
                ' = 11, length 11 - 8 = 3, giving "Set".
                ExtractClassName = Mid(XML, i + 7, i2 - (i + 7))
            Else
                ExtractClassName = ""
            End If
        Else
            ExtractClassName = ""
        End If
        Exit Function

ProcError:
        SystemError("colActions.ExtractClassName", "")
        ExtractClassName = ""
    End Function

    ''' <summary>
    ''' Returns the ConfirmationHTML of the action with the given ID, or "" when the ID is unknown.
    ''' </summary>
    Public Function HTMLForValidationID(ByVal ID As String) As String
        On Error GoTo ProcError
        Dim i As Integer
        Dim ValidationAction As clsActionValidation

        i = ActionNoFromID(ID)
        If i > 0 Then
            ' The assignment to a clsActionValidation variable fails when the action at that
            ' position is of another class; that failure is trapped and "" is returned.
            ValidationAction = Collection.Item(i)
            HTMLForValidationID = ValidationAction.ConfirmationHTML
        Else
            HTMLForValidationID = ""
        End If
        Exit Function

ProcError:
        SystemError("colActions.HTMLForValidationID", "")
        HTMLForValidationID = ""
    End Function

    ''' <summary>
    ''' Counts unclosed Ifs before the action by walking backwards from the preceding position to 1,
    ''' adding one per If and subtracting one per EndIf. Example: If, Set, If, EndIf, Set with the
    ''' target at 5 scans EndIf -1, If +1, Set, If +1 to give 1. An EndIf counts its own If, so it
    ''' reports the depth of the block's contents.
    ''' </summary>
    Public Function IFBlockLevel(ByVal ForActionID As String) As Int16
        ' ////  for the specified block ID, return how deeply nested it is
        Dim i As Integer
        Dim ID As Integer
        Dim ClassName As Object
        On Error GoTo ProcError

        IFBlockLevel = 0

        ID = ActionNoFromID(ForActionID)

        ' Also covers an unknown ID, since ActionNoFromID gives 0 for it.
        If ID < 2 Then ' //// first action is at 1, and it cant be an IF block
            Exit Function
        Else
            i = ID - 1

            Do Until i < 1
                ClassName = Collection.Item(i).ClassName
                If ClassName = "If" Then
                    IFBlockLevel = IFBlockLevel + 1

                ElseIf ClassName = "EndIf" Then
                    IFBlockLevel = IFBlockLevel - 1
                End If

                i = i - 1
            Loop
        End If

        ' More EndIfs than Ifs before the action would give a negative depth, which is clamped to
        ' 0.
        If IFBlockLevel < 0 Then IFBlockLevel = 0
        Exit Function

ProcError:
        SystemError("colActions.IFBlockLevel", "")
        IFBlockLevel = 0
    End Function

    ''' <summary>
    ''' Starting at the given action, which is expected to be an If, walks forward counting If as +1
    ''' and EndIf as -1 until the count returns to 0 or the list ends. Example: If, If, EndIf, EndIf
    ''' gives 1, 2, 1, 0, so True. A starting action that is neither leaves the count at 0 after one
    ''' step and also gives True.
    ''' </summary>
    Public Function IFBlockHasEndIf(ByVal ForActionID As String) As Boolean
        Dim i As Integer
        Dim Level As Int16
        Dim ClassName As Object
        On Error GoTo ProcError

        ' An unknown ID gives 0, and reading position 0 raises; the error is reported and the
        ' result stays False.
        i = ActionNoFromID(ForActionID)

        Do
            ClassName = Collection.Item(i).ClassName
            If ClassName = "If" Then
                Level = Level + 1
            ElseIf ClassName = "EndIf" Then
                Level = Level - 1
            End If
            i = i + 1
        Loop Until Level = 0 Or i > Collection.Count

        ' The loop can also stop by running off the end, so the count is checked again to tell the
        ' two exits apart.
        If Level = 0 Then
            IFBlockHasEndIf = True
        End If
        Exit Function

ProcError:
        SystemError("colActions.IFBlockHasEndIf", "")
    End Function

    ''' <summary>
    ''' Compares only the total number of If and EndIf actions across the whole list; True when they
    ''' are equal. Example: If, If, EndIf leaves 1, so False.
    ''' </summary>
    Public Function IFBlocksClosed() As Boolean
        Dim i As Int16
        Dim Action As Object
        Dim ClassName As Object
        On Error GoTo ProcError

        For Each Action In Collection
            ClassName = Action.ClassName
            If ClassName = "If" Then
                i = i + 1
            ElseIf ClassName = "EndIf" Then
                i = i - 1
            End If
        Next

        If i = 0 Then
            IFBlocksClosed = True
        End If
        Exit Function

ProcError:
        SystemError("colActions.IfBlocksClosed", "")
    End Function

    ''' <summary>
    ''' Forward walk like IFBlockHasEndIf, pairing ForEach with NextLoop; meant to start at a
    ''' ForEach action and returns True once its matching NextLoop is reached.
    ''' </summary>
    Public Function LoopBlockHasNextLoop(ByVal ForActionID As String) As Boolean
        Dim i As Integer
        Dim Level As Int16
        Dim ClassName As Object
        On Error GoTo ProcError

        i = ActionNoFromID(ForActionID)

        Do
            ClassName = Collection.Item(i).ClassName
            If ClassName = "ForEach" Then
                Level = Level + 1
            ElseIf ClassName = "NextLoop" Then
                Level = Level - 1
            End If
            i = i + 1
        Loop Until Level = 0 Or i > Collection.Count

        If Level = 0 Then
            LoopBlockHasNextLoop = True
        End If
        Exit Function

ProcError:
        SystemError("colActions.LoopBlockHasNextLoop", "")
    End Function

    ''' <summary>
    ''' Totals ForEach against NextLoop across the whole list, True only when the counts are equal.
    ''' </summary>
    Public Function LoopBlocksClosed() As Boolean
        Dim i As Int16
        Dim Action As Object
        Dim ClassName As Object
        On Error GoTo ProcError

        For Each Action In Collection
            ClassName = Action.ClassName
            If ClassName = "ForEach" Then
                i = i + 1
            ElseIf ClassName = "NextLoop" Then
                i = i - 1
            End If
        Next

        If i = 0 Then
            LoopBlocksClosed = True
        End If
        Exit Function

ProcError:
        SystemError("colActions.LoopBlocksClosed", "")
    End Function

    ''' <summary>
    ''' Backward count like IFBlockLevel, but over ForEach and NextLoop, giving the number of loops
    ''' still open before the action, clamped at 0.
    ''' </summary>
    Public Function LoopBlockLevel(ByVal ForActionID As String) As Int16
        ' ////  for the specified block ID, return how deeply nested it is
        Dim i As Integer
        Dim ID As Integer
        Dim ClassName As Object
        On Error GoTo ProcError

        ID = ActionNoFromID(ForActionID)

        If ID < 2 Then ' //// first action is at 1, and it cant be a loop block
            LoopBlockLevel = 0
        Else
            i = ID - 1

            Do Until i < 1
                ClassName = Collection.Item(i).ClassName
                If ClassName = "ForEach" Then
                    LoopBlockLevel = LoopBlockLevel + 1
                ElseIf ClassName = "NextLoop" Then
                    LoopBlockLevel = LoopBlockLevel - 1
                End If

                i = i - 1
            Loop
        End If

        If LoopBlockLevel < 0 Then LoopBlockLevel = 0
        Exit Function

ProcError:
        SystemError("colActions.LoopBlockLevel", "")
        LoopBlockLevel = 0
    End Function

    ''' <summary>
    ''' Returns False at the first Else that has no EndIf at its own nesting depth later in the
    ''' list, and otherwise requires the EndIfs to be at least as many as the Elses. Example: If,
    ''' Else, Set, EndIf gives -1 then 0 and the Else is matched, so True.
    ''' </summary>
    Public Function IFElseBlocksClosed() As Boolean
        'If the user has specified an action of Else then we need to make sure that the Else has an End action
        'Is there an end action for each Else?
        Dim IFCount As Integer
        Dim i As Integer
        Dim Closed As Boolean
        Dim ClassName As Object
        On Error GoTo ProcError

        For i = 1 To Collection.Count
            ClassName = Collection.Item(i).ClassName
            If ClassName = "Else" Then
                IFCount = IFCount - 1
            ElseIf ClassName = "EndIf" Then
                IFCount = IFCount + 1
            End If

            If Collection.Item(i).ClassName = "Else" Then
                'Is the end for this Else
                Closed = IFElseClosed(i) 'This is slow
                If Not Closed Then
                    IFElseBlocksClosed = False
                    Exit Function
                End If
            End If
        Next

        If IFCount >= 0 Then
            'Assume all Ifs have an End or NextLoop
            IFElseBlocksClosed = True
        End If

        Exit Function

ProcError:
        SystemError("colActions.IFElseBlocksClosed", "")
    End Function

    ''' <summary>
    ''' Looks forward from the Else at position N for an EndIf whose depth equals the Else's depth;
    ''' Ifs nested inside the Else branch have greater depth and are skipped. Example: If, Else, If,
    ''' EndIf, EndIf gives the Else depth 1; the inner EndIf at 4 has depth 2 and is skipped, and
    ''' the EndIf at 5 has depth 1, so True.
    ''' </summary>
    Private Function IFElseClosed(ByVal N As Int32) As Boolean
        '  N = which Else #?
        Dim i As Integer
        Dim IFLevel As Int16
        Dim IFCount As Int16
        Dim ClassName As Object

        On Error GoTo ProcError

        IFCount = 1
        IFLevel = IFBlockLevel(Collection.Item(N).ID)
        For i = N + 1 To Collection.Count
            If IFBlockLevel(Collection.Item(i).ID) = IFLevel Then
                ClassName = Collection.Item(i).ClassName
                If ClassName = "EndIf" Then
                    IFCount = IFCount - 1
                End If

                ' Stops at the first EndIf at the matching depth, because later ones belong to
                ' other blocks.
                If IFCount = 0 Then Exit For
            End If
        Next i

        If IFCount = 0 Then 'was balanced
            IFElseClosed = True
        End If
        Exit Function

ProcError:
        SystemError("colActions.IFElseClosed", "")
    End Function

    ''' <summary>
    ''' Keeps a stack of open block IDs in Boxes, with slot 0 unused: each If or ForEach before the
    ''' target is pushed at index CurrentIndex and each EndIf or NextLoop pops by decrementing, so a
    ''' later push overwrites the popped slot. An unknown ID gives 0 and an empty loop, so "" is
    ''' returned.
    ''' </summary>
    Public Function BlockID(ByVal ForActionID As String) As String
        ' ////  locate the "logical if" or "foreach" block that encloses the specified action.
        ' ////  return the id of that block
        Dim i As Integer
        Dim Boxes(0) As String
        Dim CurrentIndex As Int16
        Dim ID As Integer
        Dim ClassName As Object
        On Error GoTo ProcError

        ID = ActionNoFromID(ForActionID)

        For i = 1 To ID - 1
            ClassName = Collection.Item(i).ClassName
            If ClassName = "If" Or ClassName = "ForEach" Then
                CurrentIndex = CurrentIndex + 1

                ReDim Preserve Boxes(CurrentIndex)
                Boxes(CurrentIndex) = Collection.Item(i).ID

            ElseIf ClassName = "EndIf" Or ClassName = "NextLoop" Then
                CurrentIndex = CurrentIndex - 1

            End If

        Next i

        If CurrentIndex > 0 Then 'Still inside an IF or ForEach
            ' After the For loop i equals ID, so this examines the target itself. A closing EndIf
            ' or NextLoop is treated as outside its own block. Example: If A, Set, EndIf gives "A"
            ' for the Set but "" for the EndIf.
            If Collection.Item(i).ClassName = "EndIf" Or Collection.Item(i).ClassName = "NextLoop" Then
                CurrentIndex = CurrentIndex - 1
            End If

            If CurrentIndex > 0 Then
                BlockID = CStr(Boxes(CurrentIndex))
            Else
                BlockID = ""
            End If
        Else
            BlockID = ""
        End If

        Exit Function

ProcError:
        SystemError("colActions.BlockID", "")
        BlockID = ""
    End Function

    ''' <summary>
    ''' Same stack walk as BlockID restricted to If and EndIf, but with no check on the target
    ''' itself, so an EndIf returns the ID of the If it closes.
    ''' </summary>
    Public Function IFBlockID(ByVal ForActionID As String) As String
        ' ////  locate the "logical if" block that encloses the specified action.
        ' ////  return the id of that block
        Dim i As Integer
        Dim Boxes(0) As String
        Dim CurrentIndex As Int16
        Dim ID As Integer
        Dim ClassName As Object
        On Error GoTo ProcError

        ID = ActionNoFromID(ForActionID)

        For i = 1 To ID - 1
            ClassName = Collection.Item(i).ClassName
            If ClassName = "If" Then
                CurrentIndex = CurrentIndex + 1

                ReDim Preserve Boxes(CurrentIndex)
                Boxes(CurrentIndex) = Collection.Item(i).ID

            ElseIf ClassName = "EndIf" Then
                CurrentIndex = CurrentIndex - 1

            End If

        Next i

        If CurrentIndex > 0 Then  '  ////  still inside an IF 
            IFBlockID = CStr(Boxes(CurrentIndex))
        Else
            IFBlockID = ""
        End If

        Exit Function

ProcError:
        SystemError("colActions.IFBlockID", "")
        IFBlockID = ""
    End Function

    ''' <summary>
    ''' Same stack walk restricted to ForEach and NextLoop; a NextLoop target returns the ID of the
    ''' ForEach it closes.
    ''' </summary>
    Public Function LoopBlockID(ByVal ForActionID As String) As String
        ' ////  locate the "foreach" block that encloses the specified action.
        ' ////  return the id of that block
        Dim i As Integer
        Dim Boxes(0) As String
        Dim CurrentIndex As Int16
        Dim ID As Integer
        Dim ClassName As Object
        On Error GoTo ProcError

        ID = ActionNoFromID(ForActionID)

        For i = 1 To ID - 1
            ClassName = Collection.Item(i).ClassName
            If ClassName = "ForEach" Then
                CurrentIndex = CurrentIndex + 1

                ReDim Preserve Boxes(CurrentIndex)
                Boxes(CurrentIndex) = Collection.Item(i).ID

            ElseIf ClassName = "NextLoop" Then
                CurrentIndex = CurrentIndex - 1

            End If

        Next i

        If CurrentIndex > 0 Then 'Still inside a ForEach
            LoopBlockID = CStr(Boxes(CurrentIndex))
        Else
            LoopBlockID = ""
        End If

        Exit Function

ProcError:
        SystemError("colActions.LoopBlockID", "")
        LoopBlockID = ""
    End Function

    ''' <summary>
    ''' Exchanges the actions at 1-based positions x and y, keeping their ID keys. x is made the
    ''' smaller position and y is removed first, so removing it leaves position x unchanged.
    ''' </summary>
    Public Sub Swap(ByVal x As Integer, ByVal y As Integer)
        Dim ThisAction As Object
        Dim ThatAction As Object
        Dim z As Integer
        On Error GoTo ProcError
        If x = y Then Exit Sub
        If x < 0 Or y < 0 Then Exit Sub
        If x > Collection.Count Or y > Collection.Count Then Exit Sub
        If x > y Then
            z = x
            x = y
            y = z
        End If
        ThisAction = Collection.Item(x)
        ThatAction = Collection.Item(y)
        Collection.Remove(y)
        Collection.Remove(x)
        ' Collection.Add can only insert before an existing position, so a position past the
        ' current end means append instead. Example: A, B, C, D with Swap(2, 4): removing leaves
        ' A, C; D goes before 2 giving A, D, C; 4 is past the 3 items, so B is appended, giving A,
        ' D, C, B.
        If x > Collection.Count Then
            Collection.Add(ThatAction, ThatAction.ID)
        Else
            Collection.Add(ThatAction, ThatAction.ID, x)
        End If
        If y > Collection.Count Then
            Collection.Add(ThisAction, ThisAction.ID)
        Else
            Collection.Add(ThisAction, ThisAction.ID, y)
        End If
        ThisAction = Nothing
        ThatAction = Nothing
        Exit Sub

ProcError:
        SystemError("colActions.Swap", "")
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the first action whose ID equals the trimmed argument, or 0
    ''' when none matches. The other methods take 0 to mean that the action was not found.
    ''' </summary>
    Public Function ActionNoFromID(ByVal ID As String) As Integer
        Dim Action As Object
        Dim i As Integer
        On Error GoTo ProcError

        ID = ID.Trim

        For Each Action In Collection
            i = i + 1
            If Action.ID = ID Then
                ActionNoFromID = i
                Exit Function
            End If
        Next
        ActionNoFromID = 0

        Exit Function

ProcError:
        SystemError("colActions.ActionNoFromID", "")
    End Function

    ''' <summary>
    ''' Drops each Include action for which Snippets.SnippetExistsForIncludeAction returns False,
    ''' removing it by its ID key.
    ''' </summary>
    Public Sub CheckForDeletedSnippets()
        Dim Action As Object
        Dim b As Boolean
        On Error GoTo ProcError
        For Each Action In Collection
            If Action.ClassName = "Include" Then
                b = Snippets.SnippetExistsForIncludeAction(Action)
                If Not b Then Remove(Action.ID)
            End If
        Next
        Exit Sub

ProcError:
        SystemError("colActions.CheckForDeletedSnippets", "")
    End Sub

    ''' <summary>
    ''' True as soon as one Include action is found; an empty list gives False.
    ''' </summary>
    Public Function HasSnippets() As Boolean
        Dim Action As Object
        On Error GoTo ProcError

        For Each Action In Collection
            If Action.ClassName = "Include" Then
                HasSnippets = True
                Exit Function
            End If
        Next
        Exit Function

ProcError:
        SystemError("colActions.HasSnippets", "")
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of Set variable names, skipping blank names and names already
    ''' present in List or ExistingList. Example: Set A, Set B, Set A gives "A," then "A,B," and the
    ''' repeat is skipped, so "A,B".
    ''' </summary>
    Public Function VariableNamesList(Optional ByVal ExistingList As String = "") As String
        ' //// all the SET fieldnames sent in as comma delimited string;
        ' //// scan the entire action list, return all UNIQUE fieldnames we find 
        ' //// but at all costs, continue adding to list if we find a variable with the given fieldname, even if its in the exact same case
        Dim Action As Object
        Dim ClassName As Object
        Dim List As String
        Dim IncludeList As String
        Dim Snippet As clsSnippet
        On Error GoTo ProcError

        List = ""
        IncludeList = ""

        For Each Action In Collection
            ClassName = Action.ClassName
            If ClassName = "Set" Then
                Dim ActionSetVariable As clsActionSetVariable = CType(Action, clsActionSetVariable)
                If ActionSetVariable.Name.Trim.Length > 0 Then
                    If Not IsWordInList(List, ActionSetVariable.Name) And Not Core.IsWordInList(ExistingList, ActionSetVariable.Name) Then
                        If List.Length > 0 Then
                            List = AppendToEndIfCharMissing(List, ",")
                        End If
                        List = List & ActionSetVariable.Name & ","
                    End If
                End If
            ElseIf ClassName = "Include" Then
                Dim ActionIncludeVariable As clsActionInclude = CType(Action, clsActionInclude)
                Snippet = Snippets.Item(ActionIncludeVariable.SnippetID)
                If Not Snippet Is Nothing Then
                    ' Passing ExistingList plus the names gathered so far keeps the snippet from
                    ' returning names already listed, and the recursion follows nested includes.
                    IncludeList = Snippet.ActionList.VariableNamesList(ExistingList & "," & List)
                    If IncludeList.Length > 0 Then
                        If List.Length > 0 Then
                            List = AppendToEndIfCharMissing(List, ",")
                        End If
                        ' The snippet's list comes back without a trailing comma, which is why the
                        ' Set branch checks for the separator before appending.
                        List = List & IncludeList
                    End If
                End If
            End If
        Next

        ' Each Set name is added with a trailing comma, and the final one is stripped here.
        VariableNamesList = RemoveEndCharIfPresent(List, ",")

        Exit Function

ProcError:
        SystemError("colActions.VariableNamesList", "")
        VariableNamesList = ""
    End Function

    ''' <summary>
    ''' Same walk as VariableNamesList, but each name is trimmed and wrapped in percent signs before
    ''' the duplicate checks, so ExistingList must hold names in the %Name% form to exclude them.
    ''' Example: Set " A " gives "%A%".
    ''' </summary>
    Public Function VariableNamesListWithPercents(Optional ByVal ExistingList As String = "") As String
        ' //// all the SET fieldnames sent in as comma delimited string; make sure that items have percent signs on thems
        ' //// scan the entire action list, return all UNIQUE fieldnames we find 
        ' //// but at all costs, continue adding to list if we find a variable with the given fieldname, even if its in the exact same case
        Dim Action As Object
        Dim ClassName As Object
        Dim ActionIncludeVariable As clsActionInclude
        Dim ActionSetVariable As clsActionSetVariable
        Dim Name As String
        Dim List As String
        Dim IncludeList As String
        Dim Snippet As clsSnippet
        On Error GoTo ProcError

        List = ""
        IncludeList = ""

        For Each Action In Collection
            ClassName = Action.ClassName
            If ClassName = "Set" Then
                ActionSetVariable = CType(Action, clsActionSetVariable)
                If ActionSetVariable.Name.Trim.Length > 0 Then
                    Name = "%" & ActionSetVariable.Name.Trim & "%"
                    If Not IsWordInList(List, Name) And Not IsWordInList(ExistingList, Name) Then
                        If List.Length > 0 Then
                            List = AppendToEndIfCharMissing(List, ",")
                        End If
                        List = List & Name & ","
                    End If
                End If
            ElseIf ClassName = "Include" Then
                ActionIncludeVariable = CType(Action, clsActionInclude)
                Snippet = Snippets.Item(ActionIncludeVariable.SnippetID)
                If Not Snippet Is Nothing Then
                    ' Recursion uses the percent form as well, so names found in included snippets
                    ' come back already wrapped.
                    IncludeList = Snippet.ActionList.VariableNamesListWithPercents(ExistingList & "," & List)
                    If IncludeList.Length > 0 Then
                        If List.Length > 0 Then
                            List = AppendToEndIfCharMissing(List, ",")
                        End If
                        List = List & IncludeList
                    End If
                End If
            End If
        Next

        VariableNamesListWithPercents = RemoveEndCharIfPresent(List, ",")

        Exit Function

ProcError:
        SystemError("colActions.VariableNamesListWithPercents", "")
        VariableNamesListWithPercents = ""
    End Function

    ''' <summary>
    ''' Scans from position 1 and returns the first non-empty connection string from a
    ''' DatabaseUpdate, DatabaseCommand or DatabaseUpdateCustom action, or from a Set action with
    ''' DBLookup on; "" when none has one.
    ''' </summary>
    Public Function LastConnectionString() As String
        Dim Action As Object
        Dim ThisClass As String
        On Error GoTo ProcError
        LastConnectionString = ""
        For Each Action In Collection
            ' Class names are lower-cased here, so this match ignores case, whereas the block
            ' methods compare names such as "If" exactly.
            ThisClass = Action.ClassName.ToString.ToLower
            If ThisClass = "databaseupdate" Then
                Dim ActionDatabaseUpdate As clsActionDB
                ActionDatabaseUpdate = CType(Action, clsActionDB)
                If Not ActionDatabaseUpdate.ConnectionString = "" Then
                    LastConnectionString = ActionDatabaseUpdate.ConnectionString
                    Exit Function
                End If


            ElseIf ThisClass = "databasecommand" Then
                Dim ActionDatabaseCommand As clsActionDBCommand
                ActionDatabaseCommand = CType(Action, clsActionDBCommand)
                If Not ActionDatabaseCommand.ConnectionString = "" Then
                    LastConnectionString = ActionDatabaseCommand.ConnectionString
                    Exit Function
                End If


            ElseIf ThisClass = "databaseupdatecustom" Then
                Dim ActionDatabaseUpdateCustom As clsActionDBCustom
                ActionDatabaseUpdateCustom = CType(Action, clsActionDBCustom)
                If Not ActionDatabaseUpdateCustom.ConnectionString = "" Then
                    LastConnectionString = ActionDatabaseUpdateCustom.ConnectionString
                    Exit Function
                End If


            ElseIf ThisClass = "set" Then
                Dim ActionSet As clsActionSetVariable
                ActionSet = CType(Action, clsActionSetVariable)
                ' A Set action's connection string counts only when DBLookup is on, so a string
                ' left on a Set that does no lookup is ignored.
                If ActionSet.DBLookup Then
                    If Not ActionSet.DBConnectionString = "" Then
                        LastConnectionString = ActionSet.DBConnectionString
                        Exit Function
                    End If
                End If
            End If
        Next
        Exit Function

ProcError:
        SystemError("colActions.LastConnectionString", "")
        LastConnectionString = ""
    End Function

End Class
