''' <summary>
''' Holds only the common settings for a COM object step: ID, Enabled and Condition, with no
''' parameters of its own. Its description is just the class description with the condition. Its XML
''' stores the class name, ID, Enabled and Condition, and all of them except the class name are read
''' back.
''' </summary>
Public Class clsActionCOM
    Public ID As String
    Public ClassName As String = "COM"
    Public ClassDesc As String = "COM Object"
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
                SystemError(ClassName + ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Dim eConfig As clsXML

            Try

                eConfig = New clsXML
                eConfig.XML = Value

                eConfig.Extract(ID, "ID", , False)
                eConfig.Extract(Enabled, "Enabled", , False)

                ' Condition is read with True as the third argument, the form that pairs with
                ' AppendXML on the write side.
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
