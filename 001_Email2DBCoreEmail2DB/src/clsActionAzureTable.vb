''' <summary>
''' Holds the settings of an action that gets or updates a single entity in an Azure table,
''' identified by partition and row key, and exposes them as a coloured description and as XML. It
''' uses the same XML round-trip as the other actions: a fixed tag per field, the access key written
''' as a password, Condition written as nested XML, and errors reported through SystemError instead
''' of thrown.
''' </summary>
Public Class clsActionAzureTable
    Public ID As String
    Public ClassName As String = "AzureTable"
    Public ClassDesc As String = "Get/Update Azure Table Entity"
    Public Enabled As Boolean = True
    Public Condition As String
    Public AccessKey As String
    Public Account As String
    Public UseHTTPS As Boolean = True
    Public TableName As String
    Public PartitionKey As String
    Public RowKey As String
    Public FieldAssignments As String
    Public Update As Boolean
    Public AssignURLTo As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ' Errors inside the getter move on to the next statement, so a part that fails to
            ' build is simply missing from the description.
            On Error Resume Next

            ActionDescription = MarkupClassDesc(ClassDesc, Condition)
            ActionDescription += MarkUp("Account " + Account, SyntaxColor.Param1)
            ' The key is shown as partition and row joined by a colon, so PartitionKey "P1" and
            ' RowKey "R7" give "P1:R7". The URL target appears only when Update is True and
            ' AssignURLTo has characters, because Len counts Nothing as 0.
            ActionDescription = ActionDescription & IIf(Update, " Update ", " Get ") & MarkUp(PartitionKey + ":" + RowKey, SyntaxColor.Param2) _
                                 & " In Table " & MarkUp(TableName, SyntaxColor.Param2) _
                                 & IIf(Update And Len(AssignURLTo) > 0, MarkUp(" (Assign URL To " + AssignURLTo + ")", SyntaxColor.AssignToColor), "")
            ActionDescription += "</TextBlock>"
        End Get
    End Property
    Public Property XML() As String
        Get
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML

                eConfig.Append(ClassName, "Class")
                eConfig.Append(ID, "ID")
                eConfig.Append(Enabled, "Enabled")
                eConfig.AppendPassword(AccessKey, "AccessKey")
                eConfig.Append(Account, "Account")
                eConfig.Append(UseHTTPS, "UseHTTPS")
                eConfig.Append(TableName, "TableName")
                eConfig.Append(PartitionKey, "PartitionKey")
                ' The tag is spelled "Rowkey" here and in the setter; both must change together or
                ' stored row keys stop loading.
                eConfig.Append(RowKey, "Rowkey")
                eConfig.Append(FieldAssignments, "FieldAssignments")
                eConfig.Append(Update, "Update")
                eConfig.Append(AssignURLTo, "AssignURLTo")
                eConfig.AppendXML(Condition, "Condition")

                XML = eConfig.GetXML

            Catch ex As Exception
                SystemError(ClassName + ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML
                eConfig.XML = Value

                ' Class is not read back, so ClassName keeps its built-in value after loading.
                eConfig.Extract(ID, "ID", , False)
                eConfig.Extract(Enabled, "Enabled", , False)
                eConfig.Extract(AccessKey, "AccessKey", , True)
                eConfig.Extract(Account, "Account", , False)
                eConfig.Extract(UseHTTPS, "UseHTTPS", , False)
                eConfig.Extract(TableName, "TableName", , False)
                eConfig.Extract(PartitionKey, "PartitionKey", , False)
                eConfig.Extract(RowKey, "Rowkey", , False)
                eConfig.Extract(FieldAssignments, "FieldAssignments", , False)
                eConfig.Extract(Update, "Update", , False)
                eConfig.Extract(AssignURLTo, "AssignURLTo", , False)

                eConfig.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName + ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ID = UniqueKey()
    End Sub
End Class
