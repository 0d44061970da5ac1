''' <summary>
''' Holds a snippet (its identity, owning organization, author, timestamp and an ordered colActions
''' list) and converts it to and from XML through clsXML. The XML getter writes the scalar fields
''' and then a Snippet.Actions block that wraps each action's own XML in a Snippet.Action tag. The
''' setter reverses this and rebuilds ActionList from scratch. The constructor sets a fresh key, the
''' current time and an empty action list, so the getter can run straight after construction.
''' </summary>
Public Class clsSnippet
    Public ID As String
    Public OrganizationID As String
    Public Name As String
    Public CreatedByUserID As String
    Public Dated As Date
    Public ActionList As colActions

    Public ClassName As String = "Snippet"

    'Return/set the snippet in XML form
    Public Property XML() As String
        Get
            'This Returns the XML representation of the object
            Dim objXML As clsXML
            Try
                objXML = New clsXML
                objXML.XMLSectionStart(ClassName)
                objXML.Append(ID, "ID")
                objXML.Append(OrganizationID, "OrganizationID")
                objXML.Append(Name, "Name")
                objXML.Append(CreatedByUserID, "CreatedByUserID")
                objXML.Append(Dated, "Dated")

                objXML.XMLSectionStart("Snippet.Actions")
                ' ActionList is walked from 1 to Count, so it is indexed from 1 here.
                For i As Integer = 1 To ActionList.Count
                    objXML.AppendXML(ActionList.Item(i).XML, "Snippet.Action")
                Next
                objXML.XMLSectionEnd("Snippet.Actions")

                objXML.XMLSectionEnd(ClassName)
                XML = objXML.GetXML
            Catch
                SystemError("clsSnippet.getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            'This regenerates the object from XML
            Dim objXML As clsXML
            Dim TheseAtions As String
            Dim Actions As clsXML

            Try
                objXML = New clsXML
                TheseAtions = ""
                ' The list is replaced before parsing, so actions held earlier are dropped rather
                ' than merged with those in Value. If an error occurs part-way through, the list
                ' keeps only the actions added before it.
                ActionList = New colActions
                objXML.XML = Value
                ' ExtractUntil is set to the actions tag while the scalar fields are read, so each
                ' lookup is bounded to the part before the actions block and tags of the same name
                ' inside an action are not taken as the snippet's own.
                objXML.ExtractUntil = "Snippet.Actions"
                objXML.Extract(ID, "ID", False, False)
                objXML.Extract(OrganizationID, "OrganizationID", False, False)
                objXML.Extract(Name, "Name", False, False)
                objXML.Extract(CreatedByUserID, "CreatedByUserID", False, False)
                objXML.Extract(Dated, "Dated", False, False)
                ' The bound is cleared so that the Snippet.Actions block itself can be found.
                objXML.ExtractUntil = ""
                objXML.Extract(TheseAtions, "Snippet.Actions", True, False)

                Actions = New clsXML

                If TheseAtions.Length > 0 Then
                    Actions.XML = TheseAtions
                    Actions.Extract(TheseAtions, "Snippet.Action", True, False)
                    ' Each Extract on the same Actions object yields the next Snippet.Action body,
                    ' and an empty result ends the loop. An empty or absent block therefore leaves
                    ' ActionList empty.
                    Do Until TheseAtions.Length = 0

                        ActionList.AddXML(TheseAtions)
                        Actions.Extract(TheseAtions, "Snippet.Action", True, False)
                    Loop
                End If


            Catch
                ' On failure the error is logged, and fields read before the error keep their new
                ' values.
                SystemError("clsSnippet.setXML", "")
            End Try

        End Set
    End Property

    Public Sub New()
        ID = UniqueKey()
        Dated = Now()
        ActionList = New colActions
    End Sub
End Class
