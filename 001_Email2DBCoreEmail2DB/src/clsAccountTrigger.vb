Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

''' <summary>
''' One mail-processing trigger: its match conditions, extracted fields and actions. FieldsToProcess
''' and ActionList are 1-based collections throughout this class.
''' </summary>
Public Class clsAccountTrigger


    Public Name As String 'User defined to id the trigger
    Public LastEditedRevisionDesc As String
    Public LastEditedByUserID As String
    Public LastEditedDate As Date
    Public Details As String 'Extended description
    Public Enabled As Boolean 'Trigger is operational
    Public TriggerID As String 'Unique ID - to allow savvy users to change the Name property
    Public ThenProcessID As String
    Public SaveToFolderID As String 'Unique ID of the folder to save the contents in
    Public SubjectLineLIKE As String 'used to check the Subject (and maybe body) of mail for processing
    Public CheckBodyAlso As Boolean 'Check for subject words in the body
    Public CheckALLWords As Boolean 'Check for ALL the subject words (or just ANY?)
    Public FromAddressLIKE As String 'Check for specific senders only.
    Public CCAddressLike As String
    Public MarkedAsImportant As Short 'Only process if marked that way at the client
    Public MarkedAsSenstive As Short
    Public FlaggedForAction As Short
    Public SBScriptTriggerEnabled As Boolean 'Trigger processing is conditional
    Public SBScriptTrigger As String 'Conditional determined by SB Script
    Public ReceivedAfter As Date 'Only process mail received after this date. 
    Public ReceivedAfterReset As Boolean
    Public Condition As String
    Public HelperMessage As String
    Public HelperSubject As String
    Public HelperTo As String
    ''' <summary>
    ''' One character per hour for 7 days of 24 hours, 168 in all. An "N" marks an hour when the
    ''' trigger does not run.
    ''' </summary>
    Public Schedule As String 'Ven diagram 7 days X 24 hours.
    Public StopProcessingFollowingActions As Boolean
    Public MessageCount As Integer
    Public ErrorCount As Integer
    Public LastError As String
    Public FieldsToProcess As colFields
    Public ActionList As colActions
    Public ClassName As String = "Trigger"
    Public JustHeaderInXML As Boolean

    ''' <summary>
    ''' The server fills in this trigger's details, and the result is the server call's outcome.
    ''' </summary>
    Public Function Load() As Boolean
        'Go get the subset details of the trigger from the application server
        Return Core.Server.GetTrigger(Me)
    End Function

    Public Function Save() As Boolean
        Return Core.Server.PutTrigger(Me)
     
    End Function 'Save

    Public Function EnableOnServer() As Boolean
        ' Parent must be set before this call, because the account ID comes from it.
        If Core.Server.HTTPGet("enabletrigger.xml?accountid=" & Me.Parent.AccountID & "&triggerid=" & Me.TriggerID) Then
            Enabled = True
            Return True
        Else
            Return False
        End If
    End Function

    Public Function DisableOnServer() As Boolean
        If Core.Server.HTTPGet("disabletrigger.xml?accountid=" & Me.Parent.AccountID & "&triggerid=" & Me.TriggerID) Then
            ' The local flag is changed only when the server call succeeds.
            Enabled = False
            Return True
        Else
            Return False
        End If
    End Function
    Public Property Parent() As clsAccount
        Get
            Return myParent
        End Get
        Set(ByVal value As clsAccount)
            ' Only the first assignment takes effect. Later sets are ignored, so a trigger cannot
            ' be moved to another account.
            If myParent Is Nothing Then
                myParent = value
            End If
        End Set
    End Property

    Public ReadOnly Property FieldsList() As String
        Get
            'comma seperated list of operational fields.
            Dim i As Integer
            Try
                ' The list is built once and cached in strFieldsList. Callers must clear it to
                ' pick up changed fields.
                If strFieldsList.Length = 0 Then
                    For i = 1 To FieldsToProcess.Count
                        strFieldsList &= FieldsToProcess(i).Name & ","
                    Next
                    'Truncate trailing comma
                    If strFieldsList.Length > 0 Then
                        ' Drops the single trailing comma, e.g. "From,Subject," becomes
                        ' "From,Subject".
                        strFieldsList = Mid(strFieldsList, 1, strFieldsList.Length - 1)
                    End If
                    Return strFieldsList
                Else
                    Return strFieldsList
                End If
            Catch
                Core.SystemError("clsAccountTrigger.FieldsList", "")
                Return ""
            End Try
        End Get
    End Property


    Public ReadOnly Property DatabaseUpdate() As clsActionDB
        Get
            ' sets myDBUpdate to point to the first 'DatabaseUpdate' action
            ' returns nothing if there are non
            On Error Resume Next
            ' The first DatabaseUpdate action is cached. Replacing ActionList afterwards does not
            ' clear the cache.
            If myDBUpdate Is Nothing Then
                For Each action As Object In ActionList
                    If action.ClassName = "DatabaseUpdate" Then
                        myDBUpdate = action
                        Exit For
                    End If
                Next
            End If
            Return myDBUpdate
        End Get
    End Property

    Public ReadOnly Property DatabaseUpdateEnabled() As Boolean
        Get
            On Error Resume Next
            If DatabaseUpdate Is Nothing Then
                Return False
            Else
                ' Reads the cache that the DatabaseUpdate call just above filled in.
                Return myDBUpdate.Enabled
            End If
        End Get
    End Property

    Public ReadOnly Property ConditionAsText() As String
        Get
            Dim myReturn, a As String
            myReturn = "If "
            ' "*" is the default sender pattern set in New and means any sender.
            If FromAddressLIKE = "*" Then 'Check for specific senders only.
                myReturn &= "Sender Is Any"
            Else
                myReturn &= "Sender Is " & FromAddressLIKE
            End If
            myReturn &= " And Received After " & ReceivedAfter.ToShortDateString()

            ' Any positive value is shown as Important.
            If MarkedAsImportant > 0 Then
                myReturn &= " And Important"
            End If

            If SubjectLineLIKE.Length > 0 Then
                myReturn &= " And"
                If CheckBodyAlso = False Then
                    myReturn &= " Subject"
                Else
                    myReturn &= " Message Text"
                End If
                myReturn &= " Contains"
                If CheckALLWords Then
                    myReturn &= " All These "
                Else
                    myReturn &= " Any Of These "
                End If
                ' Subject words are tab-separated, and the stored form may hold the escaped tab
                ' "#x9;". Both become commas, e.g. "invoice<TAB>order<TAB>" gives "invoice,order".
                a = Replace(SubjectLineLIKE, "#x9;", Chr(9))
                myReturn &= Replace(a, Chr(9), ",")
                ' Removes at most one trailing comma, left by a trailing tab.
                If Mid(myReturn, Len(myReturn), 1) = "," Then
                    myReturn = Mid(myReturn, 1, Len(myReturn) - 1)
                End If
            End If

            If Condition.Length > 0 Then
                myReturn &= " And " & Me.ConditionText(Condition)
            End If
            Return myReturn
        End Get
    End Property

    Public Shadows Property XML() As String
        Get
            Dim i As Integer
            Try
                Dim x As clsXML = New clsXML
                ' ClassName is both the root element name and the prefix for error labels.
                x.XMLSectionStart(ClassName)

                x.Append(TriggerID, "TriggerID")

                'Do the properties
                x.Append(CCAddressLike, "CCAddressLike")

                x.Append(CheckALLWords, "CheckALLWords")
                x.Append(CheckBodyAlso, "CheckBodyAlso")
                x.Append(Details, "TriggerDetails")

                x.Append(Enabled, "TriggerEnabled")

                x.Append(FlaggedForAction, "FlaggedForAction")

                x.Append(FromAddressLIKE, "FromAddressLIKE")

                x.Append(HelperMessage, "HelperMessage")
                x.Append(HelperSubject, "HelperSubject")
                x.Append(HelperTo, "HelperTo")

                x.Append(MarkedAsImportant, "MarkedAsImportant")

                x.Append(MarkedAsSenstive, "MarkedAsSenstive")

                x.Append(Name, "TriggerName")

                x.Append(ReceivedAfter, "ReceivedAfter")
                x.Append(ReceivedAfterReset, "ReceivedAfterReset")

                x.Append(SBScriptTrigger, "SBScriptTrigger")
                x.Append(SBScriptTriggerEnabled, "SBScriptTriggerEnabled")

                x.Append(Schedule, "Schedule")

                x.Append(StopProcessingFollowingActions, "StopProcessingFollowingActions")

                x.Append(SubjectLineLIKE, "SubjectLineLIKE")

                x.Append(ThenProcessID, "ThenProcessID")

                x.Append(SaveToFolderID, "SaveToFolderID")

                x.Append(LastEditedRevisionDesc, "LastEditedRevisionDesc")
                x.Append(LastEditedByUserID, "LastEditedByUserID")
                x.Append(LastEditedDate, "LastEditedDate")

                'SBScript
                x.AppendXML(Condition, "TriggerCondition")
                ' Full XML carries every field and action definition. Header-only XML carries just
                ' the comma-separated field names.
                If Not JustHeaderInXML Then
                    x.XMLSectionStart("Trigger.Fields")
                    For i = 1 To FieldsToProcess.Count
                        x.AppendXML(FieldsToProcess(i).XML(), "")
                    Next i

                    x.XMLSectionEnd("Trigger.Fields")

                    x.XMLSectionStart("Trigger.Actions")
                    For i = 1 To ActionList.Count
                        x.AppendXML(ActionList(i).XML(), "Trigger.Action")
                    Next i
                    x.XMLSectionEnd("Trigger.Actions")
                Else
                    ' Clearing the cache forces FieldsList to rebuild from the current fields
                    ' instead of returning a stale list.
                    strFieldsList = ""
                    x.Append(FieldsList(), "FieldsList")
                End If
                x.XMLSectionEnd(ClassName)
                Return x.GetXML()
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal XML As String)
            Dim temp As String
            Dim v As clsXML
            Dim x As clsXML

            Try
                x = New clsXML
                v = New clsXML
                temp = ""
                ' Loading replaces the collections, so any fields and actions already held are
                ' discarded.
                Me.FieldsToProcess = New colFields
                Me.FieldsToProcess.Parent = Me
                Me.ActionList = New colActions
                Me.ActionList.Parent = Me
                x.XML = XML
                ' Header values are extracted with the bound set to Trigger.Fields. The bound then
                ' moves to Trigger.Actions for the fields and is cleared for the actions, so this
                ' order must be kept.
                x.ExtractUntil = "Trigger.Fields"
                x.Extract(TriggerID, "TriggerID")

                x.Extract(CCAddressLike, "CCAddressLike")
                x.Extract(CheckALLWords, "CheckAllWords")
                x.Extract(CheckBodyAlso, "CheckBodyAlso")
                x.Extract(Details, "TriggerDetails")
                x.Extract(Enabled, "TriggerEnabled")
                x.Extract(FlaggedForAction, "FlaggedForAction")
                x.Extract(FromAddressLIKE, "FromAddressLIKE")

                x.Extract(HelperMessage, "HelperMessage")
                x.Extract(HelperSubject, "HelperSubject")
                x.Extract(HelperTo, "HelperTo")

                x.Extract(MarkedAsImportant, "MarkedAsImportant")
                x.Extract(MarkedAsSenstive, "MarkedAsSenstive")
                x.Extract(Name, "TriggerName")

                x.Extract(ReceivedAfter, "ReceivedAfter")
                x.Extract(ReceivedAfterReset, "ReceivedAfterReset")
                x.Extract(SBScriptTrigger, "SBScriptTrigger")
                x.Extract(SBScriptTriggerEnabled, "SBScriptTriggerEnabled")
                x.Extract(Schedule, "Schedule")

                x.Extract(StopProcessingFollowingActions, "StopProcessingFollowingActions")
                x.Extract(SubjectLineLIKE, "SubjectLineLIKE")

                x.Extract(ThenProcessID, "ThenProcessID")

                x.Extract(SaveToFolderID, "SaveToFolderID")

                x.Extract(LastEditedRevisionDesc, "LastEditedRevisionDesc")
                x.Extract(LastEditedByUserID, "LastEditedByUserID")
                x.Extract(LastEditedDate, "LastEditedDate")

                x.Extract(Condition, "TriggerCondition", True)
                ' FieldsList is present only in header-only XML. It seeds the cache that
                ' FieldsList returns until it is cleared.
                x.Extract(strFieldsList, "FieldsList") 'a comma seperated list of non source fields

                x.ExtractUntil = "Trigger.Actions"
                x.Extract(temp, "Trigger.Fields", True)
                If temp.Length > 0 Then
                    v.XML = temp
                    ' The loop relies on each Extract call giving the next Trigger.Field and
                    ' returning an empty string once none remain.
                    v.Extract(temp, "Trigger.Field", True)
                    While temp.Length > 0
                        'pick up the field object and create a clsTriggerField class and add it to the collection
                        FieldsToProcess.AddXML(temp)
                        v.Extract(temp, "Trigger.Field", True)
                    End While
                End If

                x.ExtractUntil = ""

                x.Extract(temp, "Trigger.Actions", True)
                If temp.Length > 0 Then
                    v.XML = temp
                    ' Same pattern as the fields loop: extract until an empty string comes back.
                    v.Extract(temp, "Trigger.Action", True)
                    While temp.Length > 0
                        'pick up the action object and add it to the collection
                        ActionList.AddXML(temp)
                        v.Extract(temp, "Trigger.Action", True)
                    End While
                End If

                x.XML = ""

            Catch
                Core.SystemError(ClassName & ".setXML", "")
            End Try
        End Set

    End Property

    Public Property XMLSubset() As String
        'set/get an abreviated sequence of the trigger config to return to the client.
        Get
            Try
                Dim x As New clsXML
                ' A reduced set of header values for the client. It carries no fields, actions,
                ' CC, helper or edit-history values.
                x.XMLSectionStart("TriggerSubset")

                x.Append(TriggerID, "TriggerID")


                x.Append(CheckALLWords, "CheckALLWords")
                x.Append(CheckBodyAlso, "CheckBodyAlso")
                x.Append(Details, "TriggerDetails")

                x.Append(Enabled, "TriggerEnabled")


                x.Append(FromAddressLIKE, "FromAddressLIKE")


                x.Append(MarkedAsImportant, "MarkedAsImportant")

                x.Append(MarkedAsSenstive, "MarkedAsSenstive")

                x.Append(Name, "TriggerName")

                x.Append(ReceivedAfter, "ReceivedAfter")
                x.Append(SBScriptTriggerEnabled, "SBScriptTriggerEnabled")

                x.Append(Schedule, "Schedule")

                x.Append(SubjectLineLIKE, "SubjectLineLIKE")

                x.Append(ThenProcessID, "ThenProcessID")

                x.AppendXML(Condition, "TriggerCondition")

                x.XMLSectionEnd("TriggerSubset")
                Return x.GetXML()
            Catch
                Core.SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal XML As String)

            Try
                Dim x As New clsXML
                ' Only the subset values are overwritten. Fields, actions and members not in the
                ' subset keep their current values.
                Dim v As New clsXML
                x.XML = XML

                x.Extract(TriggerID, "TriggerID")
                x.Extract(CheckALLWords, "CheckAllWords")
                x.Extract(CheckBodyAlso, "CheckBodyAlso")
                x.Extract(Details, "TriggerDetails")

                x.Extract(Enabled, "TriggerEnabled")
                x.Extract(FromAddressLIKE, "FromAddressLIKE")
                x.Extract(MarkedAsImportant, "MarkedAsImportant")
                x.Extract(MarkedAsSenstive, "MarkedAsSenstive")
                x.Extract(Name, "TriggerName")

                x.Extract(ReceivedAfter, "ReceivedAfter")
                x.Extract(SBScriptTriggerEnabled, "SBScriptTriggerEnabled")
                x.Extract(Schedule, "Schedule")
                x.Extract(SubjectLineLIKE, "SubjectLineLIKE")
                x.Extract(ThenProcessID, "ThenProcessID")

                x.Extract(Condition, "TriggerCondition", True)

            Catch
                Core.SystemError(ClassName & ".setXMLSubset", "")
            End Try
        End Set

    End Property

    'Called by the pump to return the insert statements to be executed on the server.
    'This routine is passed a flag indicating the type of db server we are
    '    populating (MS-SQL, MS-Access, MySQL?)

    'The statement run for each processed message: the insert statement
    ReadOnly Property SQLStatement(Optional ByVal Dialect As Short = 0, Optional ByVal FromServer As Boolean = False) As String
        Get
            Return SQLInsertStatement(Dialect, FromServer)
        End Get
    End Property

    ReadOnly Property SQLInsertStatement(Optional ByVal Dialect As Short = 0, Optional ByVal FromServer As Boolean = False) As String
        Get
            Dim x As Integer, TableName As String
            Dim tc As Integer
            Dim t As Integer
            Dim Y As Integer, TN As String, myReturn As String = ""
            Dim a As String(), b() As String, c() As String, ti As String()

            On Error GoTo Err_Handler
            ' Dialect 0 is treated as 1. Dialect 2 is MySQL and gets a ";" terminator and "#"
            ' comments; any other dialect gets "--" comments.
            If Dialect = 0 Then
                Dialect = 1
            End If
            ReDim a(1)
            ReDim b(1)
            ReDim c(1)
            'we will NOT call to the server for fields specs here. this is done only once
            'for the life of a trigger and the data is serialized to the local machine.
            'this function simply goes through the field defs returning the statement.
            For x = 1 To Me.FieldsToProcess.Count
                Y = 0
                With Me.FieldsToProcess
                    ' Disabled fields and fields with no target table leave Y at 0, so they add
                    ' nothing to any statement.
                    If Len(.Item(x).InsertInto) <> 0 And .Item(x).Enabled Then
                        'Check if we have enough room in our arrays for the new fields - have we got this table yet?
                        For t = 1 To UBound(a)
                            ' Fields are grouped by target table, compared case-insensitively
                            ' after Core.SQLField formatting. Each distinct table gets its own
                            ' statement in a(), b() and c(), at indexes 1 to tc.
                            If Trim(UCase(Core.SQLField(.Item(x).InsertInto, Dialect))) = UCase(a(t)) Then
                                Y = t
                                Exit For
                            End If
                        Next
                        'Update our arrays
                        If Y = 0 Then 'New TABLE!
                            'We will have a field and value list for each table we find. So we need to populate the arrays
                            tc += 1
                            ReDim Preserve a(tc)
                            ReDim Preserve b(tc)
                            ReDim Preserve c(tc)
                            Y = UBound(a)
                        End If
                    End If

                    If Y > 0 Then 'We have a table to relate to, then DB field names

                        a(Y) = Core.SQLField(Trim(.Item(x).InsertInto), Dialect)
                        If Len(b(Y)) = 0 Then
                            'New – build start of field list
                            b(Y) = "INSERT INTO " & a(Y) & " ("
                        End If
                        If Len(c(Y)) = 0 Then
                            'New – build start of value list
                            c(Y) = "VALUES ("
                        End If
                        'append to the fieldname list
                        TN = Trim(.Item(x).InsertFieldName)
                        TN = Core.SQLField(TN, Dialect)
                        b(Y) = b(Y) & TN & ", "
                        'append to the inserted filtered variable name list - no sql or odbc
                        c(Y) = c(Y) & "@" & Replace(.Item(x).InsertFieldName, " ", "_") & ", "
                    End If
                End With
            Next
            'Compile our statements
            For t = 1 To tc 'i.e. for each table
                ' Removes the trailing ", " from each list. Ignoring any quoting added by
                ' Core.SQLField, fields Ref and Qty for table T give "INSERT INTO T (Ref, Qty)
                ' VALUES (@Ref, @Qty)".
                b(t) = Mid(b(t), 1, Len(b(t)) - 2) + ") " 'Trim off the trailing comma
                c(t) = Mid(c(t), 1, Len(c(t)) - 2) + ")" 'Trim off the trailing comma
                b(t) = b(t) & c(t)
                If Dialect = 2 Then
                    b(t) = b(t) & " ;" 'Mysql statement end
                End If
                myReturn &= b(t) & vbCrLf & vbCrLf
                'next comes the corresponding value list. send it in the pump for each message.
            Next
            ' With no statements, callers from the server get an empty string. Other callers get a
            ' single SQL comment line explaining why.
            If Len(myReturn) = 0 And Not FromServer Then
                If Dialect = 2 Then
                    myReturn = "# "
                Else
                    myReturn = "-- "
                End If
                myReturn &= "No table names specified against extracted fields." & vbCrLf
            End If

            Return myReturn
' Reached only through On Error. The property then returns Nothing after logging.
Err_Handler:
            Call Core.SystemError("clsAccountTrigger.SQLInsertStatement", "")
        End Get
    End Property

    ReadOnly Property SQLUpdateStatement(Optional ByVal Dialect As Short = 0) As String
        Get
            Dim x As Integer, TableName As String
            Dim tc As Integer
            Dim t As Integer
            Dim Y As Integer, TN As String, myReturn As String = ""
            Dim a As String(), b() As String, c() As String, ti() As String

            On Error GoTo Err_Handler
            If Dialect = 0 Then
                Dialect = 1
            End If
            ReDim a(1)
            ReDim b(1)
            ReDim c(1)

            For x = 1 To Me.FieldsToProcess.Count
                Y = 0
                With Me.FieldsToProcess
                    If Len(.Item(x).InsertInto) <> 0 And .Item(x).Enabled Then
                        'Check if we have enough room in our arrays for the new fields - have we got this table yet?
                        For t = 1 To UBound(a)
                            If Trim(UCase(Core.SQLField(.Item(x).InsertInto, Dialect))) = UCase(a(t)) Then
                                Y = t
                                Exit For
                            End If
                        Next
                        'Update our arrays
                        If Y = 0 Then 'New TABLE!
                            'We will have a field and value list for each table we find. So we need to populate the arrays
                            tc += 1
                            ReDim Preserve a(tc)
                            ReDim Preserve b(tc)
                            ReDim Preserve c(tc)
                            Y = UBound(a)
                        End If
                    End If

                    If Y > 0 Then 'We have a table to relate to, then DB field names

                        a(Y) = Core.SQLField(Trim(.Item(x).InsertInto), Dialect)
                        If Len(b(Y)) = 0 Then
                            'New – build start of field list
                            b(Y) = "UPDATE " & a(Y) & " SET "
                        End If
                        'append to the fieldname list
                        TN = Trim(.Item(x).InsertFieldName)
                        TN = Core.SQLField(TN, Dialect)
                        ' Key fields go into the WHERE clause and all other fields into the SET
                        ' list. For example, a key Ref and a field Qty give "UPDATE T SET Qty =
                        ' @Qty WHERE Ref = @Ref".
                        If .Item(x).KeyExists = False Then
                            b(Y) = b(Y) & TN & " = @" & Replace(.Item(x).InsertFieldName, " ", "_") & ", "
                        Else
                            If Len(c(Y)) = 0 Then
                                'New – build start of "WHERE"
                                c(Y) = " WHERE "
                            End If
                            'append to the inserted filtered variable name list - no sql or odbc
                            c(Y) = c(Y) & TN & " = @" & Replace(.Item(x).InsertFieldName, " ", "_") & " AND "
                        End If
                    End If
                End With
            Next
            'Compile our statements
            For t = 1 To tc 'i.e. for each table
                If c(t) <> "" Then
                    ' Removes the five characters of the trailing " AND ".
                    c(t) = Mid(c(t), 1, Len(c(t)) - 5) 'Chop back trailing " AND "
                    b(t) = Mid(b(t), 1, Len(b(t)) - 2) + c(t) 'Trim off the trailing comma
                    If Dialect = 2 Then
                        b(t) = b(t) & " ;" 'Mysql statement end
                    End If
                    b(t) = b(t) & vbCrLf
                Else
                    ' A table with no key fields gets a comment line instead of an UPDATE
                    ' statement.
                    If Dialect = 2 Then
                        b(t) = "# "
                    Else
                        b(t) = "-- "
                    End If
                    b(t) = b(t) & "No key fields for table " & a(t) & " data will only be Inserted." & vbCrLf
                End If

                myReturn &= b(t) & vbCrLf
                'next comes the corresponding value list. send it in the pump for each message.
            Next

            Return myReturn
Err_Handler:
            Call Core.SystemError("clsAccountTrigger.SQLUpdateStatement", "")
        End Get
    End Property


    ReadOnly Property SQLSelectStatement(Optional ByVal Dialect As Short = 0, Optional ByVal NOWhere As Boolean = False) As String
        Get
            Dim x As Integer, TableName As String
            Dim tc As Integer
            Dim t As Integer
            Dim Y As Integer, TN As String, myReturn As String = ""
            Dim a As String(), b() As String, c() As String, ti() As String

            On Error GoTo Err_Handler
            If Dialect = 0 Then
                Dialect = 1
            End If
            ReDim a(1)
            ReDim b(1)
            ReDim c(1)

            For x = 1 To Me.FieldsToProcess.Count
                Y = 0
                With Me.FieldsToProcess
                    If Len(.Item(x).InsertInto) <> 0 And .Item(x).Enabled Then
                        'Check if we have enough room in our arrays for the new fields - have we got this table yet?
                        For t = 1 To UBound(a)
                            If Trim(UCase(Core.SQLField(.Item(x).InsertInto, Dialect))) = UCase(a(t)) Then
                                Y = t
                                Exit For
                            End If
                        Next
                        'Update our arrays
                        If Y = 0 Then 'New TABLE!
                            'We will have a field and value list for each table we find. So we need to populate the arrays
                            tc += 1
                            ReDim Preserve a(tc)
                            ReDim Preserve b(tc)
                            ReDim Preserve c(tc)
                            Y = UBound(a)
                        End If
                    End If

                    If Y > 0 Then 'We have a table to relate to, then DB field names

                        a(Y) = Core.SQLField(Trim(.Item(x).InsertInto), Dialect)
                        If Len(b(Y)) = 0 Then
                            'New – build start of field list
                            b(Y) = "SELECT * FROM " & a(Y)
                        End If
                        'append to the fieldname list
                        TN = Trim(.Item(x).InsertFieldName)
                        TN = Core.SQLField(TN, Dialect)
                        ' With NOWhere set, key fields are ignored and every table is filtered by
                        ' the message UID parameter instead.
                        If .Item(x).KeyExists And Not NOWhere Then
                            If Len(c(Y)) = 0 Then
                                'New – build start of "WHERE"
                                c(Y) = " WHERE "
                            End If
                            'append to the inserted filtered variable name list - no sql or odbc
                            c(Y) = c(Y) & TN & " = @" & Replace(.Item(x).InsertFieldName, " ", "_") & " AND "
                        End If
                    End If
                End With
            Next
            'Compile our statements
            For t = 1 To tc 'i.e. for each table
                If NOWhere Then
                    c(t) = " WHERE [em2db_msg_uid] = @UID"
                End If

                If c(t) <> "" Then
                    ' The UID clause has no trailing " AND ", so it must not be trimmed.
                    If Not NOWhere Then
                        c(t) = Mid(c(t), 1, Len(c(t)) - 5) 'Chop back trailing " AND "
                    End If
                    b(t) = b(t) & c(t)
                    If Dialect = 2 Then
                        b(t) = b(t) & " ;" 'Mysql statement end
                    End If
                    b(t) = b(t) & vbCrLf
                Else
                    ' Without NOWhere, a table with no key fields gets a comment line instead of a
                    ' SELECT.
                    If Dialect = 2 Then
                        b(t) = "# "
                    Else
                        b(t) = "-- "
                    End If
                    b(t) = b(t) & "No key fields for table " & a(t) & " data will only be Inserted." & vbCrLf
                End If
                myReturn &= b(t) & vbCrLf
                'next comes the corresponding value list. send it in the pump for each message.
            Next

            Return myReturn
Err_Handler:
            Call Core.SystemError("clsAccountTrigger.SQLSelectStatement", "")
        End Get
    End Property

    ''' <summary>
    ''' Number is 1-based, matching the collection.
    ''' </summary>
    Public Function Field(ByVal Number As Integer) As clsTriggerField
        Return FieldsToProcess.Item(Number)
    End Function

    Function INSchedule() As Boolean
        On Error Resume Next
        'Check to see if we are in the trigger's schedule
        'Work out the current day into the week and the hour into the day
        Dim h As Short
        ' An empty schedule means the trigger runs at any hour.
        If Schedule.Length = 0 Then
            Return True
        End If
        Dim x As Short, d As Short
        'Hour
        h = Now.Hour
        If h = 0 Then
            h = 24
        End If

        'Day
        d = Now.DayOfWeek
        If d = 0 Then d = 7 ' Sunday is the last block of the week

        ' Position in the 168-character schedule: one character per hour, one block of 24 per day,
        ' with midnight counted as hour 24 of its day. For example, Monday (DayOfWeek 1) at 09:00
        ' gives 9 + 0 * 24 = 9, and Tuesday at 09:00 gives 9 + 1 * 24 = 33.
        x = h + ((d - 1) * 24) 'Position in the schedule bit string
        ' Only an "N" blocks the trigger. Any other character, or a position past the end of the
        ' string (Mid returns ""), counts as in schedule.
        If Mid(Me.Schedule, x, 1) = "N" Then
            Return False
        Else
            Return True
        End If

    End Function

    Function ConditionText(ByVal Condition As String, Optional ByVal MarkUp As Boolean = False) As String
        'Unpick the condition into English
        'Returns then as a string. Optionally placing over MarkUp for clients.
        Dim strReturn As String = ""
        Dim x() As String
        Dim i As Short
        Dim y() As String
        Dim z As String

        On Error Resume Next
        ' format is Connector|Field|Condition|Value

        x = Split(Condition, vbLf)
        For i = 0 To UBound(x)
            If x(i).Length > 0 Then
                'Convert the Condition back to English.
                y = Split(x(i), "|")
                ' The order of these replacements matters. "!?" must go before "!" and "*?" before
                ' "?". Otherwise "!?" would first become "Is Blank?" and then "Is BlankContains".
                y(2) = Replace(y(2), "!?", "Does Not Contain")
                y(2) = Replace(y(2), "!", "Is Blank")
                y(2) = Replace(y(2), "^", "Not Blank")
                y(2) = Replace(y(2), "*?", "Starts With")
                y(2) = Replace(y(2), "?", "Contains")

                'Fix any embedded markup as we are about to insert these substituted fields into the markup
                If MarkUp Then
                    ' Only the condition and value are escaped, as numeric entities, before they
                    ' are placed inside the markup.
                    y(2) = Replace(y(2), "<", "&#60;")
                    y(2) = Replace(y(2), ">", "&#62;")
                    y(3) = Replace(y(3), "<", "&#60;")
                    y(3) = Replace(y(3), ">", "&#62;")
                End If

                strReturn &= y(0)
                If MarkUp Then
                    strReturn &= " <Run Foreground='Blue' Text='"
                End If
                strReturn &= y(1) & " "
                If MarkUp Then
                    strReturn &= "'/>"
                End If
                strReturn &= y(2) & " "
                If MarkUp Then
                    strReturn &= "<Bold>"
                End If
                strReturn &= y(3)
                If MarkUp Then
                    strReturn &= "</Bold>"
                End If
                strReturn &= " "
            End If
        Next

        strReturn = strReturn.Trim
        If strReturn.Length > 0 Then
            z = "If " & strReturn
        Else
            ' An empty or blank condition gives "No Condition" rather than a bare "If".
            z = "No Condition"
        End If
        Return z
    End Function

    Public Sub New()
        TriggerID = Core.UniqueKey()
        Enabled = True
        FromAddressLIKE = "*"
        ' Hosted licences default to a fixed early date. Other licences default to 30 days from
        ' today.
        ReceivedAfter = IIf(Core.MyLicence.Hosted, DateSerial(2000, 1, 1), Now.Date.AddDays(30))
        LastEditedDate = Now
        ActionList = New colActions
        ' The collections are given this trigger as their parent when first created.
        ActionList.Parent = Me
        FieldsToProcess = New colFields
        FieldsToProcess.Parent = Me


    End Sub

    ' === Private properties. ===
    Private myParent As clsAccount
    Private myDBUpdate As clsActionDB
    Private strFieldsList As String
End Class
