''' <summary>
''' Describes an action that runs an executable file with parameters, along with flags for
''' environment variables, window style and waiting. ActionDescription shows the command line. The
''' XML property writes and reads the five program settings together with ID, Enabled and Condition.
''' Each new instance is enabled, has a unique key and waits by default.
''' </summary>
Public Class clsActionRun

#Region "Standard 3.2 Action Class Properties"
    Public ID As String
    Public ClassName As String
    Public ClassDesc As String
    Public Enabled As Boolean
    Public Condition As String
    Public ReadOnly Property ActionDescription() As String
        Get
            ActionDescription = Core.MarkupClassDesc(ClassDesc, Condition)
            ' Trim drops the joining space when EXEFileParams is empty, so a file on its own shows
            ' with no trailing blank. The command is appended straight after the class
            ' description.
            ActionDescription &= Core.MarkUp(Trim(Me.EXEFile & " " & Me.EXEFileParams), Core.SyntaxColor.Param1, False)
            ActionDescription &= "</TextBlock>"
        End Get
    End Property
#End Region

#Region "Class Specific Properities"
    Public EXEEnvironmentVars As Boolean
    Public EXEFile As String
    Public EXEFileParams As String
    Public EXEWindowStyle As Boolean
    Public EXEWait As Boolean
#End Region

#Region "Standard 3.2 Action Class XML Functions"
    Public Property XML() As String
        Get
            Try
                Dim oXML As New clsXML
                oXML.Append(Me.ClassName, "Class")
                oXML.Append(Me.ID, "ID")
                oXML.Append(Me.Enabled, "Enabled")
                oXML.Append(Me.EXEEnvironmentVars, "EXEEnvironmentVars")
                oXML.Append(Me.EXEFile, "EXEFile")
                oXML.Append(Me.EXEFileParams, "EXEFileParams")
                oXML.Append(Me.EXEWait, "EXEWait")
                oXML.Append(Me.EXEWindowStyle, "EXEWindowStyle")
                oXML.AppendXML(Me.Condition, "Condition")
                Return oXML.GetXML

            Catch
                Core.SystemError(Me.ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try

                Dim oXML As New clsXML
                oXML.XML = value

                oXML.Extract(Me.ID, "ID", False, False)
                oXML.Extract(Me.Enabled, "Enabled", False, False)
                oXML.Extract(Me.EXEEnvironmentVars, "EXEEnvironmentVars", False, False)
                oXML.Extract(Me.EXEFile, "EXEFile", False, False)
                oXML.Extract(Me.EXEFileParams, "EXEFileParams", False, False)
                oXML.Extract(Me.EXEWait, "EXEWait", False, False)
                oXML.Extract(Me.EXEWindowStyle, "EXEWindowStyle", False, False)
                oXML.Extract(Me.Condition, "Condition", True, False)
            Catch
                ' A failure while loading is reported through Core.SystemError and not rethrown,
                ' so the caller sees no exception.
                Core.SystemError(Me.ClassName & ".setXML", "")
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Me.ClassName = "Run"
        Me.ClassDesc = "Run A Program"
        Me.ID = Core.UniqueKey
        Me.Enabled = True
        ' EXEWait starts True for new actions; XML loaded afterwards replaces it with the stored
        ' value.
        Me.EXEWait = True
    End Sub

End Class
