' Three keyed wrappers around the Visual Basic Collection hold account triggers, snippets and
' connected user clients. Triggers are keyed by TriggerID, snippets by ID and clients by "C" plus
' ConnectionID, so adding a second item with the same key fails. Most members catch errors, report
' them through SystemError, and return Nothing, an empty string or False. Triggers and snippets
' convert to and from XML: getters wrap each item's own XML in one section built with clsXML, and
' setters pull elements out one by one and rebuild the items from them. The client collection only
' writes a Nodes summary.
Imports System.Runtime.CompilerServices

Public Class colTriggers
  Implements IEnumerable
  '
  Private Collection As Collection = New Collection
  ''' <summary>
  ''' The account that owns these triggers; every trigger added through this class is given it as
  ''' Parent, so it should be set before triggers are loaded.
  ''' </summary>
  Private myParent As clsAccount = Nothing
  '
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return Collection.GetEnumerator
  End Function
  ''' <summary>
  ''' TriggerID is read after the XML is assigned because it becomes the collection key; a missing
  ''' or duplicate ID makes the add fail, which is reported and returns Nothing.
  ''' </summary>
  Public Function AddXML(ByRef XML As String) As clsAccountTrigger
    Dim NewTrigger As clsAccountTrigger
    '
    Try
      NewTrigger = New clsAccountTrigger
      NewTrigger.XML = XML
      NewTrigger.Parent = myParent
      Collection.Add(NewTrigger, NewTrigger.TriggerID)
      Return NewTrigger
    Catch
      Call SystemError("colTriggers.AddXML", "")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The add runs before the parent is assigned, so a trigger rejected for a duplicate TriggerID
  ''' keeps whatever Parent it had.
  ''' </summary>
  Public Function Add(ByRef NewTrigger As clsAccountTrigger) As clsAccountTrigger
    Try
      Collection.Add(NewTrigger, NewTrigger.TriggerID)
      NewTrigger.Parent = myParent
      Return NewTrigger
    Catch
      Call SystemError("colTriggers.Add", "")
      Return Nothing
    End Try
  End Function
  Public ReadOnly Property Count() As Integer
    Get
      Return Collection.Count
    End Get
  End Property
  ''' <summary>
  ''' Integer indexes are 1-based positions in the Collection, and string indexes are TriggerIDs; a
  ''' bad index is reported, not thrown.
  ''' </summary>
  Public Sub Remove(ByVal Index As Integer)
    Try
      Collection.Remove(Index)
    Catch
      Call SystemError("colTriggers.Remove", "")
    End Try
  End Sub
  Public Sub Remove(ByVal Index As String)
    Try
      Collection.Remove(Index)
    Catch
      Call SystemError("colTriggers.Remove", "")
    End Try
  End Sub
  ''' <summary>
  ''' Unlike Remove this has no handler, so an out-of-range position or unknown key throws to the
  ''' caller.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As Integer) As clsAccountTrigger
    Get
      Return CType(Collection.Item(Index), clsAccountTrigger)
    End Get
  End Property
  Default Public ReadOnly Property Item(ByVal Index As String) As clsAccountTrigger
    Get
      Return CType(Collection.Item(Index), clsAccountTrigger)
    End Get
  End Property
  Public Property Parent() As clsAccount
    Get
      Return myParent
    End Get
    Set(ByVal Value As clsAccount)
      ' Write-once: only the first non-Nothing value sticks. Triggers already in the collection
      ' keep their own Parent, and later adds take this one.
      If myParent Is Nothing Then myParent = Value
    End Set
  End Property
  Public Property XML() As String
    Get
      '
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      '
      Try
        XMLTool = New clsXML
        ' With no triggers the result is just an empty Triggers section.
        XMLTool.XMLSectionStart("Triggers")
        '
        For Each Trigger In Collection
          XMLTool.AppendXML(Trigger.XML, "")
        Next
        '
        XMLTool.XMLSectionEnd("Triggers")
        Return XMLTool.GetXML
      Catch
        Call SystemError("Collection.getXML", "")
        Return ""
      End Try
      '
    End Get
    Set(ByVal Value As String)
      '
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      Dim XML As String
      '
      Try
        '
        XMLTool = New clsXML
        '
        XML = ""
        ' The setter replaces the contents rather than merging. If a later element fails, the
        ' triggers added before the error remain.
        Collection.Clear()
        XMLTool.XML = Value
        ' The loop relies on each Extract call yielding the next Trigger element and an empty
        ' string once none remain.
        XMLTool.Extract(XML, "Trigger", True, False)
        If (XML.Length > 0) Then
          Do
            Trigger = New clsAccountTrigger
            Trigger.XML = XML
            Trigger.Parent = myParent
            Collection.Add(Trigger, Trigger.TriggerID)
            XMLTool.Extract(XML, "Trigger", True, False)
          Loop Until XML.Length = 0
        End If
        '
      Catch
        Call SystemError("Collection.setXML", "")
      End Try
      '
    End Set
  End Property
  ''
  '' can be used on server to find out if there are any triggers which have been reset but
  '' no message has been received into them. getter reports whether any trigger is marked,
  '' setter used to mark all triggers as reset
  ''
  Public Property ReceivedAfterReset() As Boolean
    Get
      ' Returns True at the first marked trigger; with none marked, no triggers or an error, the
      ' function falls through to False.
      Dim Trigger As clsAccountTrigger
      '
      Try
        For Each Trigger In Collection
          If Trigger.ReceivedAfterReset Then
            Return True
          End If
        Next
      Catch
        Call SystemError("colTriggers.ReceivedAfterResetGet", "")
      End Try
    End Get
    Set(ByVal Value As Boolean)
      Dim Trigger As clsAccountTrigger
      '
      Try
        For Each Trigger In Collection
          ' The same value is pushed to every trigger, so assigning False clears the mark
          ' everywhere.
          Trigger.ReceivedAfterReset = Value
        Next
      Catch
        Call SystemError("colTriggers.ReceivedAfterResetSet", "")
      End Try
    End Set
  End Property
  Public Property XMLConditionsOnly() As String
    Get
      ' Asks each trigger for its xml but just thehead component - for the conditions
      '   to be sent up to the server
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("Triggers")
        '
        For Each Trigger In Collection
          ' The flag is switched on only while this trigger's XML is read, so just its header is
          ' written, then switched back; if reading the XML throws, the flag stays True on that
          ' trigger.
          Trigger.JustHeaderInXML = True
          XMLTool.AppendXML((Trigger.XML), "")
          Trigger.JustHeaderInXML = False
        Next
        '
        XMLTool.XMLSectionEnd("Triggers")
        Return XMLTool.GetXML
      Catch
        Call SystemError("colTriggers.getXMLConditionsOnly", "")
        Return ""
      End Try
      '
    End Get
    Set(ByVal Value As String)
      '
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      Dim XML As String
      '
      Try
        '
        XMLTool = New clsXML
        '
        XML = ""
        ' Like the XML setter, this replaces all triggers with those parsed from the value.
        Collection.Clear()
        XMLTool.XML = Value
        XMLTool.Extract(XML, "Trigger", True, False)
        If (XML.Length > 0) Then
          Do
            Trigger = New clsAccountTrigger
            Trigger.XML = XML
            Trigger.Parent = myParent
            Collection.Add(Trigger, Trigger.TriggerID)
            XMLTool.Extract(XML, "Trigger", True, False)
          Loop Until XML.Length = 0
        End If
        '
      Catch
        Call SystemError("colTriggers.setXMLConditionsOnly", "")
      End Try
      '
    End Set
  End Property
  Public ReadOnly Property XMLEnabledOnly() As String
    Get
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("Triggers")
        For Each Trigger In Collection
          ' Disabled triggers are left out, but the Triggers section is still written when none
          ' are enabled.
          If Trigger.Enabled Then
            XMLTool.AppendXML((Trigger.XML), "")
          End If
        Next
        XMLTool.XMLSectionEnd("Triggers")
        Return XMLTool.GetXML
      Catch
        Call SystemError("Collection.getXMLEnabledOnly", "")
        Return ""
      End Try
      '
    End Get
  End Property
  ''
  '' Used to gather or store names of triggers - to send them up to the remote administrator
  ''
  Public Property XMLNames() As String
    Get
      Dim XMLTool As clsXML
      Dim Trigger As clsAccountTrigger
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("TriggerNames")
        '
        For Each Trigger In Collection
          ' Each trigger adds only its XMLSubset, inside a TriggerNames section.
          XMLTool.AppendXML((Trigger.XMLSubset), "")
        Next
        '
        XMLTool.XMLSectionEnd("TriggerNames")
        Return XMLTool.GetXML
      Catch
        Call SystemError("Collection.setXMLNames", "")
        Return ""
      End Try
    End Get
    Set(ByVal Value As String)
      '
      Dim XMLTool As clsXML
      Dim NamesToSet As clsXML
      Dim Trigger As clsAccountTrigger
      Dim XML As String
      Dim NameID As String
      '
      Try
        XMLTool = New clsXML
        NamesToSet = New clsXML
        '
        XML = ""
        NameID = ""
        XMLTool.XML = Value
        ' This setter merges rather than replaces: the collection is not cleared, matching
        ' triggers are updated, and triggers absent from the value are kept.
        XMLTool.Extract(XML, "TriggerSubset", True, False)
        If (XML.Length > 0) Then
          Do
            NamesToSet.XML = XML
            ' The ID is read from inside the current TriggerSubset element and is used as the
            ' lookup key.
            NamesToSet.Extract(NameID, "TriggerID", False, False)
            ' Contains is checked first because Item with an unknown key would throw.
            If Collection.Contains(NameID) Then
              Trigger = Item(NameID)
            Else
              Trigger = Nothing
            End If
            If Trigger Is Nothing Then
              ' An unknown ID creates a new trigger carrying just that ID and its subset data.
              Trigger = New clsAccountTrigger
              Trigger.Parent = myParent
              Trigger.TriggerID = NameID
              Collection.Add(Trigger, Trigger.TriggerID)
            End If
            ' Parent is set again so existing triggers also take this collection's owner.
            Trigger.Parent = myParent
            Trigger.XMLSubset = XML
            XMLTool.Extract(XML, "TriggerSubset", True, False)
          Loop Until XML.Length = 0
        End If
        '
      Catch
        Call SystemError("colTriggers.setXMLNames", "")
      End Try
      '
    End Set
  End Property
  '
  '
  Public Sub Swap(ByVal x As Integer, ByVal y As Integer)
    Dim Trigger1 As clsAccountTrigger
    Dim Trigger2 As clsAccountTrigger
    ' Temporary holder used when putting the two positions in order.
    Dim Swap As Integer
    '
    Try
      '
      If x = y Then Exit Sub
      ' Positions are 1-based; values out of range are ignored silently.
      If (x < 0) Or (y < 0) Then Exit Sub
      If (x > Collection.Count) Or (y > Collection.Count) Then Exit Sub
      '
      If x > y Then Swap = x : x = y : y = Swap
      '
      Trigger1 = (CType(Collection.Item(x), clsAccountTrigger))
      Trigger2 = (CType(Collection.Item(y), clsAccountTrigger))
      '
      Collection.Remove(y)
      Collection.Remove(x)
      '
      If x > Collection.Count Then
        Collection.Add(Trigger2, Trigger2.TriggerID)
      Else
        Collection.Add(Trigger2, Trigger2.TriggerID, x)
      End If
      '
      If y > Collection.Count Then
        Collection.Add(Trigger1, Trigger1.TriggerID)
      Else
        Collection.Add(Trigger1, Trigger1.TriggerID, y)
      End If
      '
    Catch
      Call SystemError("colTriggers.Swap", "")
    End Try
  End Sub
  ''' <summary>
  ''' Gives the 1-based position of the trigger whose TriggerID equals the trimmed ID. The match is
  ''' exact and case-sensitive. Returns 0 when none matches or on error.
  ''' </summary>
  Public Function TriggerNoFromID(ByVal ID As String) As Integer
    Dim Trigger As clsAccountTrigger
    Dim Cnt As Integer
    '
    Try
      ID = ID.Trim
      For Each Trigger In Collection
        Cnt += 1
        If Trigger.TriggerID = ID Then Return Cnt
      Next
    Catch
      Call SystemError("colTriggers.TriggerNoFromID", "")
    End Try
  End Function
  ''' <summary>
  ''' Starts from Now, so the result is never later than today. DateValue drops the time: trigger
  ''' dates of the 3rd at 14:00 and the 5th give the 3rd at midnight. An empty collection gives
  ''' today's date, and an error gives the default Date.
  ''' </summary>
  Public Function OldestReceivedAfter() As Date
    Dim AnOldDate As Date
    Dim Trigger As clsAccountTrigger
    '
    Try
      AnOldDate = Now
      For Each Trigger In Collection
        If Trigger.ReceivedAfter < AnOldDate Then
          AnOldDate = Trigger.ReceivedAfter
        End If
      Next
      Return DateValue(AnOldDate)
    Catch
      Call SystemError("colTriggers.OldestReceivedAfter", "")
    End Try
  End Function
 
End Class
''' <summary>
''' A snippet holder keyed by each snippet's ID, with no owning parent.
''' </summary>
Public Class colSnippets
  Implements System.Collections.IEnumerable
  '
  Private Collection As Collection = New Collection
  '
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return Collection.GetEnumerator
  End Function
  Public Function Add(ByRef ThisItem As clsSnippet) As clsSnippet
    Try
      ' A duplicate ID is reported and returns Nothing, and the collection is left unchanged.
      Collection.Add(ThisItem, ThisItem.ID)
      Return ThisItem
    Catch
      Call SystemError("colSnippets.Add", "")
      Return Nothing
    End Try
  End Function
  Public Function AddXML(ByRef XML As String) As clsSnippet
    Dim NewSnippet As clsSnippet
    '
    Try
      NewSnippet = New clsSnippet
      NewSnippet.XML = XML
      Collection.Add(NewSnippet, NewSnippet.ID)
      Return NewSnippet
    Catch
      Call SystemError("colSnippets.AddXML", "")
      Return Nothing
    End Try
  End Function
  Public ReadOnly Property Count() As Integer
    Get
      Return Collection.Count
    End Get
  End Property
  ''' <summary>
  ''' Unlike Add, the Remove overloads have no handler, so a bad position or key throws to the
  ''' caller.
  ''' </summary>
  Public Sub Remove(ByVal Index As Integer)

    Collection.Remove(Index)

  End Sub
  Public Sub Remove(ByVal Index As String)

    Collection.Remove(Index)

  End Sub
  Default Public ReadOnly Property Item(ByVal Index As Integer) As clsSnippet
    Get
      Return CType(Collection.Item(Index), clsSnippet)
    End Get
  End Property
  ''' <summary>
  ''' An unknown key returns Nothing here, while the integer overload throws for a bad position.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As String) As clsSnippet
    Get
      If Not Collection.Contains(Index) Then Return Nothing
      Return CType(Collection.Item(Index), clsSnippet)
    End Get
  End Property
  Public Property XML() As String
    Get
      '
      Dim XMLTool As clsXML
      Dim Snippet As clsSnippet
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("Snippets")
        '
        For Each Snippet In Collection
          XMLTool.AppendXML(Snippet.XML, "")
        Next
        '
        XMLTool.XMLSectionEnd("Snippets")
        Return XMLTool.GetXML
      Catch
        Call SystemError("colSnippets.getXML", "")
        Return ""
      End Try
      '
    End Get
    Set(ByVal Value As String)
      '
      Dim XMLTool As clsXML
      Dim Snippet As clsSnippet
      Dim XML As String
      '
      Try
        '
        XMLTool = New clsXML
        '
        XML = ""
        ' The snippets are replaced entirely, one per extracted Snippet element, in the same way
        ' as the trigger XML setter.
        Collection.Clear()
        XMLTool.XML = Value
        XMLTool.Extract(XML, "Snippet", True, False)
        If (XML.Length > 0) Then
          Do
            Snippet = New clsSnippet
            Snippet.XML = XML
            Collection.Add(Snippet, Snippet.ID)
            XMLTool.Extract(XML, "Snippet", True, False)
          Loop Until XML.Length = 0
        End If
        '
      Catch
        Call SystemError("colSnippets.setXML", "")
      End Try
      '
    End Set
  End Property
  ReadOnly Property XMLForOrganization(ByVal ForUser As clsUser) As String
    Get
      Dim XMLTool As clsXML
      Dim Snippet As clsSnippet
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("Snippets")
        '
        For Each Snippet In Collection
          ' Only snippets whose OrganizationID equals the user's are written. If ForUser is
          ' Nothing the error is caught and an empty string is returned.
          If Snippet.OrganizationID = ForUser.OrganizationID Then
            XMLTool.AppendXML((Snippet.XML), "")
          End If
        Next
        '
        XMLTool.XMLSectionEnd("Snippets")
        Return XMLTool.GetXML
      Catch
        Call SystemError("colSnippets.XMLForOrganization", "")
        Return ""
      End Try
    End Get
  End Property
  '
  ' ########################################################################################
  Public Function AnyDirty() As Boolean
    Dim Snippet As clsSnippet
    '
    Try
      For Each Snippet In Collection
        If Snippet.ActionList.Dirty Then Return True
      Next
    Catch
      Call SystemError("colSnippets.AnyDirty", "")
    End Try
  End Function

  ' ########################################################################################
  Public Sub MarkAllAsSaved()
    Dim Snippet As clsSnippet
    '
    Try
      For Each Snippet In Collection
        Snippet.ActionList.Dirty = False
        Snippet.ActionList.SelectedActionID = ""
      Next
    Catch
      Call SystemError("colSnippets.MarkAllAsSaved", "")
    End Try
  End Sub
  '
  '
  ' ########################################################################################
  Public Function FindByName(ByVal Name As String) As clsSnippet
    Dim Snippet As clsSnippet
    '
    Try
      FindByName = Nothing
      Name = Name.ToLower.Trim
      For Each Snippet In Collection
        If (Snippet.Name.ToLower.Trim = Name) Then
          FindByName = Snippet
          Exit For
        End If
      Next
    Catch
      Call SystemError("colSnippets.FindByName", "")
      FindByName = Nothing
    End Try
  End Function
  '
  ' ########################################################################################
  Public Function SnippetExistsForIncludeAction(ByRef IncludeAction As clsActionInclude) As Boolean
    Dim Snippet As clsSnippet
    '
    Try
      For Each Snippet In Collection
        If (Snippet.ID = IncludeAction.SnippetID) Then
          SnippetExistsForIncludeAction = True
          Exit For
        End If
      Next
    Catch
      Call SystemError("colSnippets.SnippetExistsForIncludeAction", "")
    End Try
  End Function

End Class
Public Class colUserClients
  Implements System.Collections.IEnumerable
  '
  Private Collection As Collection = New Collection
  '
  ' ########################################################################################
  '
  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return Collection.GetEnumerator
  End Function
  ' ########################################################################################
  '
  Public Function Add(ByRef NewClient As clsUserClient) As clsUserClient
    Try
      ' The key is the ConnectionID prefixed with "C", so connection 42 is stored under "C42";
      ' string lookups and removals must use the same prefixed form.
      Collection.Add(NewClient, "C" & NewClient.ConnectionID)
      Return NewClient
    Catch
      Call SystemError("colUserClients.Add", "")
      Return Nothing
    End Try
  End Function
  ' ########################################################################################
  '
  Public ReadOnly Property Count() As Integer
    Get
      Return Collection.Count
    End Get
  End Property
  ' ########################################################################################
  '
  Public Sub Remove(ByVal Index As Integer)
    ' No handler here or in the Item overloads, so a bad position or key throws to the caller.
    Collection.Remove(Index)
  End Sub
  ' ########################################################################################
  '
  Public Sub Remove(ByVal Index As String)
    Collection.Remove(Index)
  End Sub
  ' ########################################################################################
  '
  Default Public ReadOnly Property Item(ByVal Index As Integer) As clsUserClient
    Get
      Return CType(Collection.Item(Index), clsUserClient)
    End Get
  End Property
  ' ########################################################################################
  '
  Default Public ReadOnly Property Item(ByVal Index As String) As clsUserClient
    Get
      Return CType(Collection.Item(Index), clsUserClient)
    End Get
  End Property
  ' ########################################################################################
  '
  Public ReadOnly Property XML() As String
    Get
      '
      Dim XMLTool As clsXML
      Dim Client As clsUserClient
      '
      Try
        XMLTool = New clsXML
        XMLTool.XMLSectionStart("Nodes")
        '
        For Each Client In Collection
          ' Clients with an empty NodeType are skipped. Each remaining client becomes one Node
          ' element with its fields in a fixed order.
          If Len(Client.NodeType) > 0 Then
            XMLTool.XMLSectionStart("Node")
            XMLTool.Append(Client.NodeType, "Type")
            XMLTool.Append(Client.NodeBuild, "Build")
            XMLTool.Append(Client.NodeName, "Name")
            XMLTool.Append(Client.RemoteHost, "RemoteHost")
            XMLTool.Append(Client.ConnectedOn, "ConnectedOn")
            XMLTool.Append(Client.ConnectionID, "ConnectionID")
            XMLTool.Append(Client.NodeStartedOn, "StartedOn")
            XMLTool.Append(Client.NodeLastMessage, "LastMessage")
            XMLTool.Append(Client.NodeMessagesProcessed, "MessagesProcessed")
            XMLTool.Append(Client.NodeBytesProcessed, "BytesProcessed")
            XMLTool.Append(Client.NodeMessagesOutgoing, "MessagesSent")
            XMLTool.XMLSectionEnd("Node")
          End If
        Next
        '
        XMLTool.XMLSectionEnd("Nodes")
        Return XMLTool.GetXML
      Catch
        Call SystemError("colClients.getXML", "")
        Return ""
      End Try
      '
    End Get
  End Property
  ' ########################################################################################
  '
  Public Function AnyRemoteAdministratorUsersConnected() As Boolean
    Dim Node As clsUserClient
    '
    Try
      For Each Node In Collection
        If (Not Node.User Is Nothing) And (Not Node.EdgeServer) And (Not Node.QueryServer) And (Not Node.IsClientUser) Then
          If (Not Node.LocalIP) And (Node.PushNotification) Then
            Return True
          End If
        End If
      Next
    Catch
      Call SystemError("colClients.AnyRemoteAdministratorUsersConnected", "")
    End Try
  End Function
  '
  ' ########################################################################################
  '

End Class
