''' <summary>
''' Three action classes hold the settings for SharePoint list work: getting an item, updating an
''' item and uploading a file. Each one owns a clsSharePoint object with the connection details,
''' which its constructor creates. Its URL, Username, Password and Authentication properties read
''' and write that object. The XML getter writes the class name, ID, Enabled and the action's own
''' fields, then nests the connection settings and Condition. The setter reads the same elements
''' back and passes the nested connection fragment to the owned object. ActionDescription builds a
''' one-line marked-up summary of the list or file and the server.
''' </summary>
Public Class clsActionSPGetItem
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String

    ''' <summary>
    ''' ListName and ListID are stored side by side, and both are written to XML. Nothing here
    ''' derives one from the other.
    ''' </summary>
    Public ListName As String
    Public ListID As String
    Public View As String
    Public QueryFieldAssignments As String
    Public ReturnFieldAssignments As String
    ''' <summary>
    ''' This field is created by the constructor and is kept for the life of the action. The XML
    ''' setter loads new settings into this same instance instead of replacing it.
    ''' </summary>
    Public SharePoint As clsSharePoint

    ''' <summary>
    ''' UniqueKey gives every new action its own ID. When stored XML is loaded afterwards, the XML
    ''' setter overwrites that ID with the saved one.
    ''' </summary>
    Sub New()
        ClassName = "SharePointGetItem"
        ClassDesc = "Get Item From SharePoint List"
        ID = UniqueKey()
        SharePoint = New clsSharePoint
        Enabled = True
    End Sub
    Public ReadOnly Property ActionDescription As String
        Get
            Dim res As String = MarkupClassDesc(ClassDesc, Condition)
            ' The site is added in parentheses only when it is non-empty. For example, URL server1
            ' with Site docs shows as server1 (docs), while an empty Site shows only server1.
            res += MarkUp(ListName, SyntaxColor.Param1) + " On Server " + MarkUp(SharePoint.URL & IIf(Len(SharePoint.Site) > 0, " (" + SharePoint.Site + ")", ""), SyntaxColor.Param2)
            ' A closing TextBlock tag ends the text. Nothing in this property adds the matching
            ' opening tag.
            res += "</TextBlock>"
            Return res
        End Get
    End Property
    Public Property XML As String
        Get
            Try
                Dim oXML As New clsXML
                ' The class name is written under a Class element. The setter never reads it back,
                ' because the loading class already fixes the type.
                oXML.Append(ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.QueryFieldAssignments, "QueryFieldAssignments")
                oXML.Append(Me.ReturnFieldAssignments, "ReturnFieldAssignments")
                oXML.Append(Me.ListName, "ListName")
                oXML.Append(Me.ListID, "ListID")
                oXML.Append(Me.View, "View")
                ' The connection settings and Condition use AppendXML rather than Append. The
                ' setter reads exactly these two with the extra True argument to Extract.
                oXML.AppendXML((Me.SharePoint.XML), "SharePoint")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                SystemError(ClassName + ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal inXML As String)
            Try
                ' This local SharePoint string hides the field of the same name, so Me.SharePoint
                ' is needed to reach the owned object.
                Dim xml As New clsXML, SharePoint As String = ""
                xml.XML = inXML
                xml.Extract(Me.ID, "ID")
                xml.Extract(Me.Enabled, "Enabled")
                xml.Extract(Me.QueryFieldAssignments, "QueryFieldAssignments")
                xml.Extract(Me.ReturnFieldAssignments, "ReturnFieldAssignments")
                xml.Extract(Me.ListName, "ListName")
                xml.Extract(Me.ListID, "ListID")
                xml.Extract(Me.View, "View")
                xml.Extract(SharePoint, "SharePoint", True)
                ' The extracted fragment is handed to the existing clsSharePoint, which parses its
                ' own settings.
                Me.SharePoint.XML = SharePoint
                xml.Extract(Me.Condition, "Condition", True)
            Catch
                SystemError(ClassName + ".getXML")
            End Try
        End Set
    End Property

    Public Property URL() As String
        Get
            ' If SharePoint is Nothing, the error is suppressed and the getter returns Nothing
            ' instead of throwing.
            On Error Resume Next
            Return SharePoint.URL
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            ' The value is assigned only when it differs, so setting the current value leaves the
            ' connection object untouched.
            If value <> SharePoint.URL Then
                SharePoint.URL = value
            End If
        End Set
    End Property

    Public Property Username() As String
        Get
            On Error Resume Next
            Return SharePoint.Username
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Username Then
                SharePoint.Username = value
            End If
        End Set
    End Property

    Public Property Password() As String
        Get
            On Error Resume Next
            Return SharePoint.Password
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Password Then
                SharePoint.Password = value
            End If
        End Set
    End Property

    Public Property Authentication() As String
        Get
            On Error Resume Next
            Return SharePoint.Authentication
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Authentication Then
                SharePoint.Authentication = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' This class holds the settings for updating an item. ItemIDField and ReturnIDField are plain
''' strings that are stored and serialized as they are.
''' </summary>
Public Class clsActionSPUpdateItem
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String

    Public ListName As String
    Public ListID As String
    Public View As String
    Public FieldAssignments As String
    Public ReturnIDField As String
    Public ItemIDField As String
    Public SharePoint As clsSharePoint

    ''' <summary>
    ''' The summary has the same form as the get-item action: the list name, then the server URL,
    ''' with the site in parentheses only when Site is set.
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim res As String = MarkupClassDesc(ClassDesc, Condition)
            res += MarkUp(ListName, SyntaxColor.Param1) + " On Server " + MarkUp(SharePoint.URL & IIf(Len(SharePoint.Site) > 0, " (" + SharePoint.Site + ")", ""), SyntaxColor.Param2)
            res += "</TextBlock>"
            Return res
        End Get
    End Property
    Public Property XML As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.FieldAssignments, "FieldAssignments")
                oXML.Append(Me.ItemIDField, "ItemIDField")
                oXML.Append(Me.ReturnIDField, "ReturnIDField")
                oXML.Append(Me.ListName, "ListName")
                oXML.Append(Me.ListID, "ListID")
                oXML.Append(Me.View, "View")
                ' The connection settings are nested with AppendXML, matching the Extract call
                ' with True in the setter.
                oXML.AppendXML((Me.SharePoint.XML), "SharePoint")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                SystemError(ClassName + ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal inXML As String)
            Try
                ' The local SharePoint string holds the raw nested fragment until it is passed to
                ' Me.SharePoint.
                Dim xml As New clsXML, SharePoint As String = ""
                xml.XML = inXML
                xml.Extract(Me.ID, "ID")
                xml.Extract(Me.Enabled, "Enabled")
                xml.Extract(Me.FieldAssignments, "FieldAssignments")
                xml.Extract(Me.ItemIDField, "ItemIDField")
                xml.Extract(Me.ReturnIDField, "ReturnIDField")
                xml.Extract(Me.ListName, "ListName")
                xml.Extract(Me.ListID, "ListID")
                xml.Extract(Me.View, "View")
                xml.Extract(SharePoint, "SharePoint", True)
                ' Settings are loaded into the existing connection object. This needs the
                ' constructor to have created it first.
                Me.SharePoint.XML = SharePoint
                xml.Extract(Me.Condition, "Condition", True)
            Catch
                SystemError(ClassName + ".getXML")
            End Try
        End Set
    End Property

    Public Property URL() As String
        Get
            On Error Resume Next
            Return SharePoint.URL
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            ' The write happens only when the URL changes. Repeating the same value does nothing.
            If value <> SharePoint.URL Then
                SharePoint.URL = value
            End If
        End Set
    End Property

    Public Property Authentication() As String
        Get
            On Error Resume Next
            Return SharePoint.Authentication
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Authentication Then
                SharePoint.Authentication = value
            End If
        End Set
    End Property

    Public Property Username() As String
        Get
            On Error Resume Next
            Return SharePoint.Username
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Username Then
                SharePoint.Username = value
            End If
        End Set
    End Property

    Public Property Password() As String
        Get
            On Error Resume Next
            Return SharePoint.Password
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Password Then
                SharePoint.Password = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The constructor appears after the properties, but it still runs before any of them. It
    ''' creates the clsSharePoint object that all of them dereference.
    ''' </summary>
    Sub New()
        ClassName = "SharePointUpdateItem"
        ClassDesc = "Update Item In SharePoint List"
        ID = UniqueKey()
        SharePoint = New clsSharePoint
        Enabled = True
    End Sub
End Class

''' <summary>
''' This class holds the settings for uploading a file. Mask, MaxFileSize and IncludeInline are
''' stored with the action, and are serialized along with RenameTo and FieldAssignTo.
''' </summary>
Public Class clsActionSPUpload
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public LastError As String
    Public Condition As String

    Public Mask As String
    Public MaxFileSize As Integer
    Public IncludeInline As Boolean
    Public FileName As String
    Public SaveToURL As String
    Public ListName As String
    Public ListID As String
    Public ItemIDField As String
    Public RenameTo As String
    Public FieldAssignTo As String
    Public SharePoint As clsSharePoint

    Sub New()
        ClassName = "SharePointUpload"
        ClassDesc = "Upload To SharePoint"
        ID = UniqueKey()
        SharePoint = New clsSharePoint
        Enabled = True
    End Sub
    Public ReadOnly Property ActionDescription As String
        Get
            Dim res As String = MarkupClassDesc(ClassDesc, Condition)
            ' Unlike the two list actions, the summary names FileName rather than ListName.
            res += MarkUp(FileName, SyntaxColor.Param1) + " On Server " + MarkUp(SharePoint.URL & IIf(Len(SharePoint.Site) > 0, " (" + SharePoint.Site + ")", ""), SyntaxColor.Param2)
            res += "</TextBlock>"
            Return res
        End Get
    End Property
    Public Property XML As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.Mask, "Mask")
                ' MaxFileSize is an Integer and round-trips through the same element name in the
                ' setter.
                oXML.Append(Me.MaxFileSize, "MaxFileSize")
                oXML.Append(Me.FileName, "FileName")
                oXML.Append(Me.SaveToURL, "SaveToURL")
                oXML.Append(Me.ListName, "ListName")
                oXML.Append(Me.ListID, "ListID")
                oXML.Append(Me.ItemIDField, "ItemIDField")
                oXML.Append(Me.RenameTo, "RenameTo")
                oXML.Append(Me.FieldAssignTo, "FieldAssignTo")
                oXML.Append(Me.IncludeInline, "IncludeInline")
                oXML.Append(Me.ListName, "ListName")
                oXML.Append(Me.ListID, "ListID")
                ' The nested connection XML and Condition come last, after all the upload fields.
                oXML.AppendXML((Me.SharePoint.XML), "SharePoint")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                SystemError(ClassName + ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal inXML As String)
            Try
                Dim xml As New clsXML, SharePoint As String = ""
                xml.XML = inXML
                xml.Extract(Me.ID, "ID")
                xml.Extract(Me.Enabled, "Enabled")
                xml.Extract(Me.Mask, "Mask")
                xml.Extract(Me.MaxFileSize, "MaxFileSize")
                xml.Extract(Me.FileName, "FileName")
                xml.Extract(Me.SaveToURL, "SaveToURL")
                xml.Extract(Me.ListName, "ListName")
                xml.Extract(Me.ListID, "ListID")
                xml.Extract(Me.ItemIDField, "ItemIDField")
                xml.Extract(Me.RenameTo, "RenameTo")
                xml.Extract(Me.FieldAssignTo, "FieldAssignTo")
                xml.Extract(Me.IncludeInline, "IncludeInline")
                xml.Extract(Me.ListName, "ListName")
                xml.Extract(Me.ListID, "ListID")
                ' The fragment is read with the True argument, in the same way as Condition, and
                ' then given to the owned connection object.
                xml.Extract(SharePoint, "SharePoint", True)
                Me.SharePoint.XML = SharePoint
                xml.Extract(Me.Condition, "Condition", True)
            Catch
                SystemError(ClassName + ".getXML")
            End Try
        End Set
    End Property

    Public Property URL() As String
        Get
            On Error Resume Next
            Return SharePoint.URL
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            ' This only writes through when the value has changed. A Nothing SharePoint object is
            ' suppressed by On Error Resume Next.
            If value <> SharePoint.URL Then
                SharePoint.URL = value
            End If
        End Set
    End Property

    Public Property Authentication() As String
        Get
            On Error Resume Next
            Return SharePoint.Authentication
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Authentication Then
                SharePoint.Authentication = value
            End If
        End Set
    End Property

    Public Property Username() As String
        Get
            On Error Resume Next
            Return SharePoint.Username
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Username Then
                SharePoint.Username = value
            End If
        End Set
    End Property

    Public Property Password() As String
        Get
            On Error Resume Next
            Return SharePoint.Password
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> SharePoint.Password Then
                SharePoint.Password = value
            End If
        End Set
    End Property

End Class
