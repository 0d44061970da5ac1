''' <summary>
''' Action that sets a named variable, either to Value or from a database lookup. An optional
''' Operation is applied, and the variable can be appended to or persisted.
''' </summary>
Public Class clsActionSetVariable
    ''' <summary>
    ''' ID starts as a key from Core.UniqueKey and is replaced by the stored "ID" whenever the XML
    ''' property is set.
    ''' </summary>
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    ''' <summary>
    ''' Condition is passed to MarkupClassDesc for display and saved as nested XML through AppendXML
    ''' rather than Append.
    ''' </summary>
    Public Condition As String
    Public Name As String
    Public Value As String
    ''' <summary>
    ''' Operation holds a number that OperationDesc maps to a label; 0 maps to "Nothing" and
    ''' produces no suffix in ActionDescription.
    ''' </summary>
    Public Operation As Short
    Public Append As Boolean
    Public Persist As Boolean
    ''' <summary>
    ''' When DBLookup is True, ActionDescription shows DBConnectionString in place of Value; the
    ''' three DB fields below are saved whether or not the lookup is on.
    ''' </summary>
    Public DBLookup As Boolean
    Public DBConnectionString As String
    Public DBSQL As String
    Public DBReturnField As String

    ''' <summary>
    ''' ClassName and ClassDesc are fixed here and never read back from XML, so a loaded action
    ''' keeps the constructor's values for both.
    ''' </summary>
    Sub New()
        ClassName = "Set"
        ClassDesc = "Set Variable"
        ID = Core.UniqueKey
        Enabled = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String
            Dim ForValue As String

            ' With DBLookup on, the description shows the lookup source in place of Value.
            If DBLookup Then
                ForValue = "Lookup From " & DBConnectionString
            Else
                ForValue = Value
            End If

            ' IIf evaluates both branches, so OperationDesc runs even when Operation is 0.
            ' Example: Name "Count", Value "1", Operation 1 and Append True give the marked-up
            ' text "Count = 1 (Increment) (Append)" after the class description.
            str = MarkupClassDesc(ClassDesc, Condition) &
                  MarkUp(Name, SyntaxColor.Param1, False) & " = " &
                  MarkUp(ForValue, SyntaxColor.Param2, False) &
                  IIf(Operation > 0, MarkUp(" (" & OperationDesc(Operation) & ") ", SyntaxColor.IfOperator, False), "") &
                  IIf(Append, MarkUp(" (Append)", SyntaxColor.Param3, False), "") &
                  IIf(Persist, MarkUp(" (Persist)", SyntaxColor.Param3, False), "")

            ' Only the closing TextBlock tag is added here; all earlier parts come from
            ' MarkupClassDesc and MarkUp.
            Return str & "</TextBlock>"
        End Get
    End Property

    Public Property XML As String
        Get
            Try
                Dim tXML As New clsXML

                ' ClassName is written under "Class" but the setter does not read it back.
                tXML.Append(ClassName, "Class")
                tXML.Append(ID, "ID")
                tXML.Append(Enabled, "Enabled")
                tXML.Append(Name, "Name")
                tXML.Append(Value, "Value")
                tXML.Append(Persist, "Persist")
                ' Operation is stored as its number, so the numbering in OperationDesc is part of
                ' the saved format. Reordering the cases changes the meaning of existing actions.
                tXML.Append(Operation, "Operation")
                tXML.Append(Append, "Append")
                tXML.Append(DBLookup, "DBLookup")
                ' The connection string is written with AppendPassword and read with the final
                ' Extract flag set. The two must stay paired.
                tXML.AppendPassword(DBConnectionString, "DBConnectionString")
                tXML.Append(DBSQL, "DBSQL")
                tXML.Append(DBReturnField, "DBReturnField")
                tXML.AppendXML(Condition, "Condition")

                ' If any Append call throws, the error is reported through SystemError and the
                ' getter returns "" instead of partial XML.
                Return tXML.GetXML
            Catch
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal NewValue As String)

            Try
                Dim tXML As New clsXML

                ' The XML text must be loaded before any Extract call, since every Extract reads
                ' from it.
                tXML.XML = NewValue

                ' Fields are extracted one by one in order, so a failure partway leaves the
                ' earlier fields with new values and the later ones unchanged.
                tXML.Extract(ID, "ID", False, False)
                tXML.Extract(Enabled, "Enabled", False, False)
                tXML.Extract(Name, "Name", False, False)
                tXML.Extract(Value, "Value", False, False)
                tXML.Extract(Persist, "Persist", False, False)
                ' The number read here is shown by OperationDesc; a number outside its cases gives
                ' an empty label but still adds the bracketed suffix in ActionDescription when
                ' above 0.
                tXML.Extract(Operation, "Operation", False, False)
                tXML.Extract(Append, "Append", False, False)
                tXML.Extract(DBLookup, "DBLookup", False, False)
                tXML.Extract(DBConnectionString, "DBConnectionString", False, True)
                tXML.Extract(DBSQL, "DBSQL", False, False)
                tXML.Extract(DBReturnField, "DBReturnField", False, False)
                ' Condition is the only field read with the first Extract flag set, matching its
                ' write through AppendXML.
                tXML.Extract(Condition, "Condition", True, False)
            Catch
                ' Errors are only reported; the setter does not restore earlier values.
                SystemError(ClassName & ".setXML", "")
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Maps an operation number to its display label. Numbers outside 0 to 33 return "".
    ''' </summary>
    Public Function OperationDesc(ByVal OperationNumber As Short) As String

        Select Case OperationNumber
            Case 0 : Return "Nothing"
            Case 1 : Return "Increment"
            Case 2 : Return "Decrement"
            Case 3 : Return "Add To"
            Case 4 : Return "Subtract From"
            Case 5 : Return "Add Days To"
            Case 6 : Return "Subtract Days From"
            Case 7 : Return "Convert To Upper Case"
            Case 8 : Return "Convert To Lower Case"
            Case 9 : Return "Trim Blanks"
            Case 10 : Return "Remove All Whitespace"
            Case 11 : Return "Remove First And Last Characters"
            Case 12 : Return "Add Space Character To End"
            Case 13 : Return "Word Capitalize"
            Case 14 : Return "Convert HTML To Plain Text"
            Case 15 : Return "Convert HTML To XML"
            Case 16 : Return "Extract First Line"
            Case 17 : Return "Extract First Email Address Only"
            Case 18 : Return "Extract All Email Addresses"
            Case 19 : Return "Extract First URL"
            Case 20 : Return "Extract All URL's"
            Case 21 : Return "Encrypt"
            Case 22 : Return "Decrypt"
            Case 23 : Return "URL Encode"
            Case 24 : Return "URL Decode"
            Case 25 : Return "Base 64 Encode"
            Case 26 : Return "Base 64 Decode"
            Case 27 : Return "Quoted Printable Encode"
            Case 28 : Return "Quoted Printable Decode"
            Case 29 : Return "Create MD5 Hash (URL Encoded)"
            Case 30 : Return "Create Global Unique Identifier"
            Case 31 : Return "Remove Invalid Filename Characters"
            Case 32 : Return "Get Length"
            Case 33 : Return "Extract First Word"

            ' Unknown numbers, including negative ones, fall through to an empty label.
            Case Else
                Return ""
        End Select

    End Function

End Class
