''' <summary>
''' Keeps the common settings of a CRM update step (ID, Enabled and Condition). It converts them to
''' and from XML for storage and to a short coloured description.
''' </summary>
Public Class clsActionCRM
    Public ID As String
    Public ClassName As String = "CRM"
    Public ClassDesc As String = "Update A CRM System"
    Public Enabled As Boolean = True
    Public Condition As String

    Public ReadOnly Property ActionDescription() As String
        Get
            ActionDescription = MarkupClassDesc(ClassDesc, Condition)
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
                eConfig.AppendXML(Condition, "Condition")

                XML = eConfig.GetXML

            Catch ex As Exception
                ' A failed write is reported through SystemError and yields an empty string.
                SystemError(ClassName + ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Dim eConfig As clsXML

            Try

                Dim CRMUpdates As String


                eConfig = New clsXML
                CRMUpdates = ""
                eConfig.XML = Value

                ' Tags are read under the same names the getter writes. Class is written but never
                ' read, so ClassName keeps its default.
                eConfig.Extract(ID, "ID", , False)
                eConfig.Extract(Enabled, "Enabled", , False)
                eConfig.Extract(CRMUpdates, "CRMUpdates", , False)

                eConfig.Extract(Condition, "Condition", True)

                eConfig.XML = ""
            Catch ex As Exception
                SystemError(ClassName + ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' Each new instance gets its own key, and loading XML reads the stored ID over it.
        ID = UniqueKey()
    End Sub

End Class
