''' <summary>
''' Holds the settings of a save-as-PDF action and converts them to and from XML. The constructor
''' fixes the class name, assigns a fresh ID and turns on Enabled and RenderMessage. The XML setter
''' overwrites these from saved XML using the same tag names the getter writes. ActionDescription
''' turns the render flags and save options into one marked-up summary line, showing the save part
''' only when a target folder is set.
''' </summary>
Public Class clsActionSaveAsPDF
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public Header As String
    Public Footer As String
    Public HeaderHeight As Short
    Public FooterHeight As Short
    Public RenderMessage As Boolean
    Public RenderURL As Boolean
    Public URL As String
    Public PageSize As String
    Public Landscape As Boolean
    Public SaveTo As String
    Public FileName As String
    Public AssignTo As String
    Public Overwrite As Boolean
    Public Unique As Boolean
    Public PrintAfter As Boolean
    Public Password As String

    Sub New()
        ClassName = "SaveAsPDF"
        ClassDesc = "Save As PDF"
        ID = Core.UniqueKey
        Enabled = True
        ' A new action shows "(Render Message)" in its description until loaded XML changes the
        ' flag.
        RenderMessage = True
    End Sub

    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String

            str = MarkupClassDesc(ClassDesc, Condition)

            ' Both notes can appear together, e.g. RenderMessage and RenderURL True with URL "x"
            ' give " (Render Message) (Render URL x)". IIf evaluates both branches, so the URL
            ' text is built even when RenderURL is False.
            str = str & IIf(RenderMessage, " (Render Message)", "") &
                  IIf(RenderURL, " (Render URL " & URL & ")", "")

            ' Len returns 0 for Nothing, so an unset SaveTo hides FileName, Overwrite, Unique and
            ' AssignTo as well. Example: SaveTo "C:\Out", FileName "a.pdf" and Unique True give "
            ' Save To C:\Out a.pdf (Make Unique)" in coloured markup.
            If Len(SaveTo) > 0 Then

                str = str & " Save To " & MarkUp(SaveTo & " " & FileName, SyntaxColor.Param1, False) &
                      IIf(Overwrite, MarkUp("(Overwrite)", SyntaxColor.Param3, False), "") &
                      IIf(Unique, MarkUp(" (Make Unique)", SyntaxColor.Param3, False), "") &
                      IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor, False), "")

            End If

            Return str & "</TextBlock>"
        End Get
    End Property

    Public Property XML As String
        Get
            Try
                Dim tXML As New clsXML

                ' Stored under "Class" for identification, but never read back by the setter.
                tXML.Append(ClassName, "Class")
                tXML.Append(ID, "ID")
                tXML.Append(Enabled, "Enabled")
                tXML.Append(Header, "Header")
                tXML.Append(Footer, "Footer")
                tXML.Append(HeaderHeight, "HeaderHeight")
                tXML.Append(FooterHeight, "FooterHeight")
                tXML.Append(RenderMessage, "RenderMessage")
                tXML.Append(RenderURL, "RenderURL")
                tXML.Append(URL, "URL")
                tXML.Append(PageSize, "PageSize")
                tXML.Append(Landscape, "Landscape")
                tXML.Append(SaveTo, "SaveTo")
                tXML.Append(FileName, "FileName")
                tXML.Append(AssignTo, "AssignTo")
                tXML.Append(Overwrite, "Overwrite")
                tXML.Append(Unique, "Unique")
                tXML.Append(PrintAfter, "PrintAfter")
                ' The password is the only field written with AppendPassword and read with
                ' Extract's last flag True; keep the two paired.
                tXML.AppendPassword(Password, "Password")
                tXML.AppendXML(Condition, "Condition")

                Return tXML.GetXML
            Catch
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get

        Set(ByVal Value As String)

            Try
                Dim tXML As New clsXML

                tXML.XML = Value

                ' Each field is read by the tag its getter wrote, so a new setting must be added
                ' to both lists with the same tag.
                tXML.Extract(ID, "ID", False, False)
                tXML.Extract(Enabled, "Enabled", False, False)
                tXML.Extract(Header, "Header", False, False)
                tXML.Extract(Footer, "Footer", False, False)
                tXML.Extract(HeaderHeight, "HeaderHeight", False, False)
                tXML.Extract(FooterHeight, "FooterHeight", False, False)
                tXML.Extract(RenderMessage, "RenderMessage", False, False)
                tXML.Extract(RenderURL, "RenderURL", False, False)
                tXML.Extract(URL, "URL", False, False)
                tXML.Extract(PageSize, "PageSize", False, False)
                tXML.Extract(Landscape, "Landscape", False, False)
                tXML.Extract(SaveTo, "SaveTo", False, False)
                tXML.Extract(FileName, "FileName", False, False)
                tXML.Extract(AssignTo, "AssignTo", False, False)
                tXML.Extract(Overwrite, "Overwrite", False, False)
                tXML.Extract(Unique, "Unique", False, False)
                tXML.Extract(PrintAfter, "PrintAfter", False, False)
                tXML.Extract(Password, "Password", False, True)
                ' Condition is read with the third flag True, matching its AppendXML write.
                tXML.Extract(Condition, "Condition", True, False)
            Catch
                SystemError(ClassName & ".setXML", "")
            End Try

        End Set
    End Property

End Class
