''' <summary>
''' Two action classes hold the settings for downloading from and uploading to SkyDrive. Each owns a
''' clsOAUTH2 object, which the constructor creates and names after the action's class name. The XML
''' getter writes the action fields and nests the OAuth2 settings and Condition. The setter reads
''' them back, and it replaces the OAuth2 settings only when the stored fragment is non-empty, so
''' XML without one keeps the constructor's object as it is. Fields such as Result, ReturnXml,
''' ExtraReturnXml and the collections are never serialized, so they exist only for the life of the
''' instance. ActionDescription composes a marked-up summary line.
''' </summary>
Public Class clsActionSkyGet

    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public Condition As String
    Public Result As String
    Public callback As String
    Public OAuth2 As clsOAUTH2
    Public UserID As String
    Public ScreenName As String
    Public AssignTo As String
    Public Cache As Boolean
    Public GetFromFile As String
    Public SaveToFolder As String
    Public UserProfileUrl As String
    Public UserProfileImgUrl As String
    Public GetFromFileId As String
    Public ReturnXml As String
    Public ExtraReturnXml As String
    ''' <summary>
    ''' This collection is created with each instance, starts empty and is not saved to XML.
    ''' </summary>
    Public FileList As New Collection

    Sub New()
        ClassName = "SkydriveDownload"
        ClassDesc = "Download From Skydrive"
        ' UserID starts as an empty string rather than Nothing, so it is written as empty until
        ' loaded.
        UserID = ""
        ID = UniqueKey()
        Enabled = True
        OAuth2 = New clsOAUTH2
        ' This gives the OAuth2 object the same name that the XML getter writes under the Class
        ' element.
        OAuth2.ActionName = ClassName
    End Sub

    Public Property XML As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.UserID, "UserID")
                oXML.Append(Me.ScreenName, "ScreenName")
                oXML.Append(Me.SaveToFolder, "SaveToFolder")
                oXML.Append(Me.Cache, "Cache")
                oXML.Append(Me.GetFromFile, "GetFromFile")
                oXML.Append(Me.AssignTo, "AssignTo")
                oXML.AppendXML((Me.OAuth2.XML), "OAuth2")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                SystemError(ClassName + ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal inXML As String)
            Try
                ' The local OAuth2 string hides the field, so the owned object is reached as
                ' Me.OAuth2 later on.
                Dim xml As New clsXML, OAuth2 As String = ""
                xml.XML = inXML
                xml.Extract(ID, "ID")
                xml.Extract(Me.Enabled, "Enabled")
                xml.Extract(Me.UserID, "UserID")
                xml.Extract(Me.ScreenName, "ScreenName")
                xml.Extract(Me.SaveToFolder, "SaveToFolder")
                xml.Extract(Me.Cache, "Cache")
                xml.Extract(Me.GetFromFile, "GetFromFile")
                xml.Extract(Me.AssignTo, "AssignTo")
                xml.Extract(OAuth2, "OAuth2", True)
                xml.Extract(Me.Condition, "Condition", True)
                ' The OAuth2 fragment is applied only when non-empty. For example, stored XML with
                ' no OAuth2 element leaves the existing OAuth2 settings unchanged.
                If OAuth2.Length > 0 Then Me.OAuth2.XML = OAuth2
            Catch
                SystemError(ClassName + ".getXML")
            End Try
        End Set
    End Property
    Public ReadOnly Property ActionDescription As String

        Get
            Dim res As String = MarkupClassDesc(ClassDesc, Condition)
            ' GetFromFile and SaveToFolder always appear in the text, even when they are empty.
            res += MarkUp(GetFromFile, SyntaxColor.Param1) + " From "
            res += MarkUp(ScreenName, SyntaxColor.Param2)
            res += " To "
            res += MarkUp(SaveToFolder, SyntaxColor.Param2)
            ' The AssignTo suffix is added only when AssignTo is set. For example, AssignTo Var1
            ' adds the text (Assign To Var1) in the AssignToColor.
            res &= IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " + AssignTo + ")", SyntaxColor.AssignToColor), "")
            res += "</TextBlock>"
            Return res
        End Get
    End Property
End Class

Public Class clsActionSkyUpload
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public HasError As Boolean
    Public Condition As String
    Public Result As String
    Public callback As String
    Public OAuth2 As clsOAUTH2
    Public UserID As String
    Public ScreenName As String
    Public AssignTo As String
    Public Mask As String
    Public MaxFileSize As Integer
    Public IncludeInline As Boolean
    Public FileName As String
    Public RenameTo As String
    Public SaveToFolder As String
    Public Overwrite As Boolean
    Public UserProfileUrl As String
    Public UserProfileImgUrl As String
    Public GetFromFileId As String
    ''' <summary>
    ''' FileList and ExportList start empty with each instance and are not part of the XML.
    ''' </summary>
    Public FileList As New Collection
    Public ExportList As New Collection
    Public ReturnXml As String
    Public ExtraReturnXml As String

    Public Property XML As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.UserID, "UserID")
                oXML.Append(Me.ScreenName, "ScreenName")
                oXML.Append(Me.SaveToFolder, "SaveToFolder")
                oXML.Append(Me.Overwrite, "Overwrite")
                oXML.Append(Me.FileName, "FileName")
                oXML.Append(Me.RenameTo, "RenameTo")
                oXML.Append(Me.Mask, "Mask")
                oXML.Append(Me.IncludeInline, "IncludeInline")
                ' MaxFileSize is serialized here, and the setter reads it back under the same
                ' element name.
                oXML.Append(Me.MaxFileSize, "MaxFileSize")
                oXML.Append(Me.AssignTo, "AssignTo")
                oXML.AppendXML((Me.OAuth2.XML), "OAuth2")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML
            Catch
                SystemError(ClassName + ".getXML")
                Return ""
            End Try
        End Get
        Set(ByVal inXML As String)
            Try
                Dim xml As New clsXML, OAuth2 As String = ""
                xml.XML = inXML
                xml.Extract(ID, "ID")
                xml.Extract(Me.Enabled, "Enabled")
                xml.Extract(Me.UserID, "UserID")
                xml.Extract(Me.ScreenName, "ScreenName")
                xml.Extract(Me.SaveToFolder, "SaveToFolder")
                xml.Extract(Me.Overwrite, "Overwrite")
                xml.Extract(Me.FileName, "FileName")
                xml.Extract(Me.RenameTo, "RenameTo")
                xml.Extract(Me.Mask, "Mask")
                xml.Extract(Me.IncludeInline, "IncludeInline")
                xml.Extract(Me.MaxFileSize, "MaxFileSize")
                xml.Extract(Me.AssignTo, "AssignTo")
                xml.Extract(OAuth2, "OAuth2", True)
                xml.Extract(Me.Condition, "Condition", True)
                ' As with the download action, an empty OAuth2 fragment leaves the constructor's
                ' OAuth2 settings in place.
                If OAuth2.Length > 0 Then Me.OAuth2.XML = OAuth2
            Catch
                SystemError(ClassName + ".getXML")
            End Try
        End Set
    End Property

    Sub New()
        ClassName = "SkydriveUpload"
        ClassDesc = "Upload To Skydrive"
        UserID = ""
        ID = UniqueKey()
        Enabled = True
        OAuth2 = New clsOAUTH2
        ' OAuth2 is named after this class, so the upload and download actions hand different
        ' names to their OAuth2 objects.
        OAuth2.ActionName = ClassName
    End Sub
    Public ReadOnly Property ActionDescription As String

        Get
            Dim res As String = MarkupClassDesc(ClassDesc, Condition)
            res += MarkUp(FileName, SyntaxColor.Param1) + " To "
            res += MarkUp(ScreenName, SyntaxColor.Param2)
            ' Unlike the download summary, the folder part is added only when SaveToFolder is set.
            ' With an empty folder, the text ends after the screen name.
            res &= IIf(Len(SaveToFolder) > 0, " To " + MarkUp(SaveToFolder, SyntaxColor.Param2), "")
            res &= IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " + AssignTo + ")", SyntaxColor.AssignToColor), "")
            res += "</TextBlock>"
            Return res
        End Get
    End Property
End Class
