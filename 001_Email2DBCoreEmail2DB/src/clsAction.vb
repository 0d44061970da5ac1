' Six action classes each hold one configurable step's settings in public fields, build a one-line
' marked-up description for display, and save or load those settings as XML through clsXML. Every
' description starts with MarkupClassDesc(ClassDesc, Condition), appends coloured parameters
' through markup helpers and closes with "</TextBlock>". The XML getters write a "Class" element
' from ClassName, but no setter reads it back, so ClassName and ClassDesc always come from the
' constructor. A caller constructs an instance, which gets a fresh ID from UniqueKey and Enabled =
' True, then assigns XML to replace those values with saved ones. Errors in either direction go to
' SystemError, tagged with ClassName plus ".getXML" or ".setXML".
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic

Public Class clsActionCRMGet

    ''' <summary>
    ''' Assigned from UniqueKey in New, then overwritten whenever XML is loaded.
    ''' </summary>
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public LoginParams As String
    Public CRMClassName As String
    Public CRMDisplayName As String
    Public CRMEntityType As String
    Public CRMEntityName As String
    Public InternalCRMType As String
    Public QueryFieldAssignments As String
    Public ReturnFieldAssignments As String

    ''' <summary>
    ''' With On Error Resume Next, a failing step is skipped and the text built so far is still
    ''' returned, so a partial description can appear instead of an error.
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            ActionDescription = MarkupClassDesc(ClassDesc, Condition) & _
                Core.markup(CRMType, SyntaxColor.Param1)
            ActionDescription = ActionDescription & _
                Core.markup(CRMEntityName, SyntaxColor.Param2) & "</TextBlock>"
        End Get
    End Property

    ''' <summary>
    ''' The setter writes both CRMDisplayName and InternalCRMType, so the display name follows the
    ''' type. Assigning CRMDisplayName directly afterwards lets the two differ.
    ''' </summary>
    Public Property CRMType As String
        Get
            CRMType = InternalCRMType
        End Get
        Set(value As String)
            CRMDisplayName = value
            InternalCRMType = value
        End Set
    End Property

    ''' <summary>
    ''' Each Append writes one element whose tag is the second argument. The setter must read the
    ''' same tags back, so a renamed tag has to change in both places. On failure, the error is
    ''' logged and an empty string is returned.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")
            XMLUtil.Append(LoginParams, "LoginParams")
            XMLUtil.Append(CRMClassName, "CRMClassName")
            XMLUtil.Append(CRMDisplayName, "CRMDisplayName")
            XMLUtil.Append(CRMEntityType, "CRMEntityType")
            XMLUtil.Append(CRMEntityName, "CRMEntityName")
            ' The stored tag is "CRMType", not the field name. The setter reads this tag back into
            ' InternalCRMType.
            XMLUtil.Append(InternalCRMType, "CRMType")
            XMLUtil.Append(QueryFieldAssignments, "QueryFieldAssignments")
            XMLUtil.Append(ReturnFieldAssignments, "ReturnFieldAssignments")
            ' Condition is written with AppendXML rather than Append, and the setter reads it with
            ' the third Extract argument set to True. These two calls have to stay paired.
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML
            Exit Property

Label_Error:
            SystemError(ClassName & ".getXML", "")
            XML = "" & ""

        End Get
        Set(value As String)
            ' Fields are filled in order. If an Extract fails, earlier fields already hold the
            ' loaded values, later ones keep their previous values, and the error is only logged.
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")
            XMLUtil.Extract(LoginParams, "LoginParams")
            XMLUtil.Extract(CRMClassName, "CRMClassName")
            XMLUtil.Extract(CRMDisplayName, "CRMDisplayName")
            XMLUtil.Extract(CRMEntityType, "CRMEntityType")
            XMLUtil.Extract(CRMEntityName, "CRMEntityName")
            ' Extracting straight into InternalCRMType bypasses the CRMType setter. CRMDisplayName
            ' therefore comes only from its own element, not from the type.
            XMLUtil.Extract(InternalCRMType, "CRMType")
            XMLUtil.Extract(QueryFieldAssignments, "QueryFieldAssignments")
            XMLUtil.Extract(ReturnFieldAssignments, "ReturnFieldAssignments")
            XMLUtil.Extract(Condition, "Condition", True)
            Exit Property

Label_Error:
            SystemError(ClassName & ".setXML", "")

        End Set
    End Property

    ''' <summary>
    ''' The ID from UniqueKey only lasts for a new action. Loading XML replaces it with the saved
    ''' ID.
    ''' </summary>
    Public Sub New()

        ClassName = "CRMGet"
        ClassDesc = "CRM Get Entity"
        ID = UniqueKey()

        'set defaults
        Enabled = True

    End Sub

End Class

''' <summary>
''' Same layout as clsActionCRMGet. Instead of query and return assignments it stores one
''' FieldAssignments string, plus CRMEntityIDField and ReturnIDField.
''' </summary>
Public Class clsActionCRMUpdate

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public LoginParams As String
    Public CRMClassName As String
    Public CRMDisplayName As String
    Public CRMEntityType As String
    Public CRMEntityName As String
    Public CRMEntityIDField As String
    Public ReturnIDField As String
    Public InternalCRMType As String
    Public FieldAssignments As String

    ''' <summary>
    ''' Built the same way as the CRM get description: type in Param1 colour, entity name in Param2.
    ''' Errors are skipped rather than raised.
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            ActionDescription = MarkupClassDesc(ClassDesc, Condition) & _
                Core.markup(CRMType, SyntaxColor.Param1)
            ActionDescription = ActionDescription & _
                Core.markup(CRMEntityName, SyntaxColor.Param2) & "</TextBlock>"
        End Get
    End Property

    ''' <summary>
    ''' Setting the type also overwrites CRMDisplayName, as in clsActionCRMGet.
    ''' </summary>
    Public Property CRMType As String
        Get
            CRMType = InternalCRMType
        End Get
        Set(value As String)
            CRMDisplayName = value
            InternalCRMType = value
        End Set
    End Property

    ''' <summary>
    ''' The tag order here only has to match the names the setter extracts; each value is found by
    ''' its tag.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")
            XMLUtil.Append(LoginParams, "LoginParams")
            XMLUtil.Append(CRMClassName, "CRMClassName")
            XMLUtil.Append(CRMDisplayName, "CRMDisplayName")
            XMLUtil.Append(CRMEntityType, "CRMEntityType")
            XMLUtil.Append(CRMEntityName, "CRMEntityName")
            XMLUtil.Append(CRMEntityIDField, "CRMEntityIDField")
            XMLUtil.Append(InternalCRMType, "CRMType")
            XMLUtil.Append(ReturnIDField, "ReturnIDField")
            XMLUtil.Append(FieldAssignments, "FieldAssignments")
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML
            Exit Property

Label_Error:
            SystemError(ClassName & ".getXML", "")
            XML = "" & ""

        End Get
        Set(value As String)
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")
            XMLUtil.Extract(LoginParams, "LoginParams")
            XMLUtil.Extract(CRMClassName, "CRMClassName")
            XMLUtil.Extract(CRMDisplayName, "CRMDisplayName")
            XMLUtil.Extract(CRMEntityType, "CRMEntityType")
            XMLUtil.Extract(CRMEntityName, "CRMEntityName")
            XMLUtil.Extract(CRMEntityIDField, "CRMEntityIDField")
            ' Reads the "CRMType" tag directly into the backing field, so CRMDisplayName is not
            ' touched here.
            XMLUtil.Extract(InternalCRMType, "CRMType")
            XMLUtil.Extract(ReturnIDField, "ReturnIDField")
            XMLUtil.Extract(FieldAssignments, "FieldAssignments")
            XMLUtil.Extract(Condition, "Condition", True)
            Exit Property

Label_Error:
            SystemError(ClassName & ".setXML", "")

        End Set
    End Property

    ''' <summary>
    ''' A new action is enabled with a fresh ID until XML is loaded over it.
    ''' </summary>
    Public Sub New()

        ClassName = "CRMUpdate"
        ClassDesc = "CRM Update"
        ID = UniqueKey()

        'set defaults
        Enabled = True

    End Sub

End Class

''' <summary>
''' Settings for a CSV output action: target file, delimiter and line terminator, optional header
''' and field lists, and optional sending with SendTo, SendFreq and SendClear.
''' </summary>
Public Class clsActionCSV

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public FileName As String
    ''' <summary>
    ''' Saved and loaded as a number; its values are not interpreted in this class.
    ''' </summary>
    Public FileFormat As Short
    Public Delimiter As String
    Public LineTerminator As String
    Public DontAddHeader As Boolean
    Public FieldList As String
    Public HeaderList As String
    Public CustomFieldList As Boolean
    Public Send As Boolean
    Public SendTo As String
    Public SendFreq As Short
    Public SendClear As Boolean

    ''' <summary>
    ''' Example: FileName "out.csv" with Send False gives the class text, "out.csv" in Param1
    ''' colour, then "&lt;/TextBlock&gt;". With Send True, " Send To" and the SendTo address in
    ''' Param2 colour go before the closing tag.
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next

            ActionDescription = MarkupClassDesc(ClassDesc, Condition)
            ActionDescription = ActionDescription & _
                MarkUp(FileName, SyntaxColor.Param1)

            If Send Then
                ActionDescription = ActionDescription & " Send To" & _
                    MarkUp(SendTo, SyntaxColor.Param2)
            End If

            ActionDescription = ActionDescription & "</TextBlock>"

        End Get

    End Property

    ''' <summary>
    ''' Both the header fields and the send fields are saved whatever Send and CustomFieldList hold,
    ''' so switching those flags off keeps the other values for later.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")
            XMLUtil.Append(FileName, "FileName")
            XMLUtil.Append(FileFormat, "FileFormat")
            XMLUtil.Append(LineTerminator, "LineTerminator")
            XMLUtil.Append(Send, "Send")
            XMLUtil.Append(SendClear, "SendClear")
            XMLUtil.Append(SendFreq, "SendFreq")
            XMLUtil.Append(SendTo, "SendTo")
            XMLUtil.Append(Delimiter, "Delimiter")
            XMLUtil.Append(DontAddHeader, "DontAddHeader")
            XMLUtil.Append(FieldList, "FieldList")
            XMLUtil.Append(HeaderList, "HeaderList")
            XMLUtil.Append(CustomFieldList, "CustomFieldList")
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML()

            Exit Property

Label_Error:
            SystemError(ClassName & ".getXML", "")
            XML = "" & ""

            Exit Property
        End Get
        Set(value As String)
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")
            XMLUtil.Extract(FileName, "FileName")
            XMLUtil.Extract(FileFormat, "FileFormat")
            XMLUtil.Extract(LineTerminator, "LineTerminator")
            XMLUtil.Extract(Send, "Send")
            XMLUtil.Extract(SendClear, "SendClear")
            XMLUtil.Extract(SendFreq, "SendFreq")
            XMLUtil.Extract(SendTo, "SendTo")
            XMLUtil.Extract(Delimiter, "Delimiter")
            XMLUtil.Extract(DontAddHeader, "DontAddHeader")
            XMLUtil.Extract(FieldList, "FieldList")
            XMLUtil.Extract(HeaderList, "HeaderList")
            XMLUtil.Extract(CustomFieldList, "CustomFieldList")
            XMLUtil.Extract(Condition, "Condition", True)

            'Empty the utilty class - not used again so breaking the class terminate logic is not a problem
            XMLUtil.XML = ""

            Exit Property
Label_Error:
            SystemError(ClassName & ".setXML", "")

        End Set
    End Property

    ''' <summary>
    ''' The constructor defaults, "CRLF" and ",", only last until XML is loaded. A saved document
    ''' then supplies its own values.
    ''' </summary>
    Public Sub New()
        ClassName = "CSV"
        ClassDesc = "Update A CSV File"
        ID = UniqueKey()

        'set defaults
        Enabled = True
        LineTerminator = "CRLF"
        Delimiter = ","
    End Sub
End Class

''' <summary>
''' Settings for a database update action: connection string, dialect, and whether the update runs
''' at a named client computer.
''' </summary>
Public Class clsActionDB

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ConnectionString As String
    Public UseInternal As Boolean
    Public Dialect As Short
    Public ClientUpdate As Boolean
    Public ClientUpdateComputerName As String


    ''' <summary>
    ''' No error handler here, so an exception from MarkUp reaches the caller. IIf evaluates both
    ''' branches, so MarkUp runs even when ClientUpdate is False. Example: ClientUpdate True with
    ''' name "PC1" adds " (Update At Client: PC1)" in Param2 colour. With an empty name it adds "
    ''' (Update At Client)".
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim newdesc As String

            newdesc = MarkupClassDesc(ClassDesc, Condition)
            newdesc = newdesc & MarkUp(ConnectionString, SyntaxColor.Param1)

            Return newdesc & _
                    IIf(ClientUpdate, MarkUp(" (Update At Client" & _
                    IIf(Len(ClientUpdateComputerName) > 0, ": " & ClientUpdateComputerName, "") & _
                    ")", SyntaxColor.Param2), "") & "</TextBlock>"

        End Get

    End Property


    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")
            ' The connection string goes through AppendPassword. The setter reads it with the
            ' fourth Extract argument True, and the two must stay matched.
            XMLUtil.AppendPassword(ConnectionString, "ConnectionString")
            XMLUtil.Append(UseInternal, "UseInternal")
            XMLUtil.Append(Dialect, "Dialect")
            XMLUtil.Append(ClientUpdate, "ClientUpdate")
            XMLUtil.Append(ClientUpdateComputerName, "ClientUpdateComputerName")
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML

            Exit Property

Label_Error:
            SystemError(ClassName & ".getXML", "")
            XML = "" & ""

            Exit Property
        End Get
        Set(value As String)
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")
            ' The empty third argument keeps the default. The fourth argument pairs with
            ' AppendPassword in the getter.
            XMLUtil.Extract(ConnectionString, "ConnectionString", , True)
            XMLUtil.Extract(UseInternal, "UseInternal")
            XMLUtil.Extract(Dialect, "Dialect")
            XMLUtil.Extract(ClientUpdate, "ClientUpdate")
            XMLUtil.Extract(ClientUpdateComputerName, "ClientUpdateComputerName")
            XMLUtil.Extract(Condition, "Condition", True)

            Exit Property
Label_Error:
            SystemError(ClassName & ".setXML", "")

        End Set
    End Property

    Public Sub New()

        ClassName = "DatabaseUpdate"
        ClassDesc = "Update A Database"
        ID = UniqueKey()

        'set defaults
        Enabled = True

        'set actionGlobals on new classes when running hosted
        If MyLicence.Hosted Then
            ' Only newly constructed actions get these hosted defaults. Loading XML replaces them
            ' with the stored ClientUpdate and computer name.
            ClientUpdate = True
            ClientUpdateComputerName = MyLicence.NodeName
        End If

    End Sub

End Class

''' <summary>
''' Carries only the common fields, so its XML holds just Class, ID, Enabled and Condition, and its
''' description is only the class text.
''' </summary>
Public Class clsActionDBAmazon

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public ReadOnly Property ActionDescription As String
        Get
            Dim newdesc As String
            newdesc = MarkupClassDesc(ClassDesc, Condition)
            Return newdesc & "</TextBlock>"
        End Get
    End Property


    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML

            Exit Property
Label_Error:

            SystemError(ClassName & ".getXML", "")
            XML = "" & ""

            Exit Property
        End Get
        Set(value As String)
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")
            XMLUtil.Extract(Condition, "Condition", True)

            Exit Property
Label_Error:

            SystemError(ClassName & ".setXML", "")

        End Set
    End Property

    Public Sub New()

        ClassName = "Amazon"
        ClassDesc = "Update Amazon"
        ID = UniqueKey()

        'default values
        Enabled = True

    End Sub

End Class

''' <summary>
''' Settings for an Azure SQL database action: server, database, credentials, and three SQL
''' statements with a flag recording whether the SQL was modified.
''' </summary>
Public Class clsActionAZ

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String

    Public SQLStatement As String
    Public SQLSelectStatement As String
    Public SQLUpdateStatement As String
    Public SQLModified As Boolean

    Public Server As String
    Public Username As String
    Public Password As String

    Public Database As String

    Public ReadOnly Property ActionDescription As String
        Get
            Dim newdesc As String
            newdesc = MarkupClassDesc(ClassDesc, Condition)
            ' Example: Server "srv" and Database "db" produce "srv" in Param1 colour, a space,
            ' then "(db)" in Param2 colour.
            newdesc = newdesc & MarkUp(Server, SyntaxColor.Param1) & " "
            newdesc = newdesc & MarkUp("(" & Database & ")", SyntaxColor.Param2)
            Return newdesc & "</TextBlock>"
        End Get
    End Property


    Public Property XML() As String
        Get
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error
            XMLUtil = New clsXML

            XMLUtil.Append(ClassName, "Class")
            XMLUtil.Append(ID, "ID")
            XMLUtil.Append(Enabled, "Enabled")

            XMLUtil.Append(Server, "Server")
            XMLUtil.Append(Database, "Database")
            XMLUtil.Append(Username, "Username")
            ' The password is saved with AppendPassword and loaded with the fourth Extract
            ' argument True, the same pairing used for the database connection string.
            XMLUtil.AppendPassword(Password, "Password")

            XMLUtil.Append(SQLSelectStatement, "SQLSelectStatement")
            XMLUtil.Append(SQLStatement, "SQLStatement")
            XMLUtil.Append(SQLUpdateStatement, "SQLUpdateStatement")
            XMLUtil.Append(SQLModified, "SQLModified")
            XMLUtil.AppendXML(Condition, "Condition")

            XML = XMLUtil.GetXML

            Exit Property

Label_Error:

            SystemError(ClassName & ".getXML", "")
            XML = "" & ""
        End Get
        Set(value As String)
            Dim XMLUtil As clsXML
            On Error GoTo Label_Error

            XMLUtil = New clsXML
            XMLUtil.XML = value

            XMLUtil.Extract(ID, "ID")
            XMLUtil.Extract(Enabled, "Enabled")

            XMLUtil.Extract(Server, "Server")
            XMLUtil.Extract(Database, "Database")
            XMLUtil.Extract(Username, "Username")
            XMLUtil.Extract(Password, "Password", , True)

            XMLUtil.Extract(SQLSelectStatement, "SQLSelectStatement")
            XMLUtil.Extract(SQLStatement, "SQLStatement")
            XMLUtil.Extract(SQLUpdateStatement, "SQLUpdateStatement")
            XMLUtil.Extract(SQLModified, "SQLModified")
            XMLUtil.Extract(Condition, "Condition", True)

            Exit Property

Label_Error:
            SystemError(ClassName & ".setXML", "")

        End Set
    End Property


    ''' <summary>
    ''' Each empty argument falls back to the matching field, so calling it with no arguments uses
    ''' the stored settings. Example: server "myserver", database "db", user "admin" gives
    ''' Server=tcp:myserver.database.windows.net,1433, Database=db and Uid=admin@myserver.
    ''' </summary>
    Public ReadOnly Property ConnectionString(Optional TServer As String = "", _
            Optional TDatabase As String = "", Optional TUser As String = "", _
            Optional TPassword As String = "") As String
        Get
            'If the input is blank then the person is using the
            'default values

            On Error Resume Next

            ' The ODBC driver name is fixed; only server, database and credentials vary.
            ConnectionString = "Driver={SQL Server Native Client 10.0}"

            If Len(TServer) = 0 Then TServer = Server
            If Len(TDatabase) = 0 Then TDatabase = Database
            If Len(TUser) = 0 Then TUser = Username
            If Len(TPassword) = 0 Then TPassword = Password

            ' The domain check ignores case, so "MyServer.Database.Windows.Net" is left as given
            ' and not suffixed again.
            If InStr(1, TServer, ".database.windows.net", CompareMethod.Text) = 0 Then
                TServer = TServer & ".database.windows.net"
            End If

            ' A comma means a port is already given, so "host,1444" keeps its port and 1433 is
            ' added only when no comma is present.
            If InStr(1, TServer, ",", CompareMethod.Binary) = 0 Then
                TServer = TServer & ",1433"
            End If
            ConnectionString = ConnectionString & ";Server=tcp:" & TServer
            ConnectionString = ConnectionString & ";Database=" & TDatabase

            ' A user that already contains "@" is left alone. Otherwise the part of the server
            ' before its first dot is appended. After the suffix step the server always contains a
            ' dot, so "admin" with "myserver.database.windows.net" becomes "admin@myserver".
            If InStr(1, TUser, "@", CompareMethod.Text) = 0 Then
                TUser = TUser & "@" & Mid(TServer, 1, InStr(1, TServer, ".") - 1)
            End If
            ConnectionString = ConnectionString & ";Uid=" & TUser
            ' The password is inserted as it is, after the user, with no quoting.
            ConnectionString = ConnectionString & ";Pwd=" & TPassword

            ' Encryption is always requested, and the string ends with a semicolon.
            ConnectionString = ConnectionString & ";Encrypt=yes;"

        End Get
    End Property

    ''' <summary>
    ''' A new Azure action starts enabled with a fresh ID and empty connection details until XML is
    ''' loaded.
    ''' </summary>
    Public Sub New()

        ClassName = "Azure"
        ClassDesc = "Update An Azure Database"
        ID = UniqueKey()

        'default values
        Enabled = True

    End Sub

End Class
