''' <summary>
''' Two settings classes for email processing, each turned to and from an XML string through clsXML.
''' clsTriggerField holds the rules for finding, trimming, checking and storing one value taken from
''' a message. clsActionAttach holds the options for handling attachments and renders them as a
''' marked-up description. In each class the XML getter writes fields with Append and the setter
''' reads them back with Extract under the same tag names, so a field added to one side must be
''' added to the other. Both constructors assign a fresh ID from UniqueKey, and the XML setter
''' extracts ID along with the other fields.
''' </summary>
Public Class clsTriggerField
    Public ID As String
    Public Name As String
    Public Enabled As Boolean = True
    Public ExtractBuiltIn As Boolean
    Public ExtractBuiltInField As String
    Public CheckSubjectLine As Boolean
    ''' <summary>
    ''' This field starts at 1 rather than 0 and is saved under the tag StartFromLastExtractPoint.
    ''' </summary>
    Public StartFromLastExtractPoint As Short = 1
    Public LookFor As String
    Public ThenLookFor As String
    Public StartAfterLookFor As Short
    Public CaseSensitive As Boolean
    ''' <summary>
    ''' The integer literal 1 converts to True for a Boolean, so this stop rule is on by default.
    ''' </summary>
    Public Until_EndOfLine As Boolean = 1
    Public Until_EndOfBody As Boolean
    Public Until_NextBlankLine As Boolean
    Public Until_AnyChars As Boolean
    Public Until_ThisMany As Boolean
    Public Until_TheseWords As Boolean
    Public Until_EndTag As Boolean

    ''' <summary>
    ''' This is the default set of stop characters; the doubled quote inside the literal stands for
    ''' one double-quote character, and the set begins with a space.
    ''' </summary>
    Public UntilAnyOfTheseChars As String = " :;,!""%&()_{}[]@~<>/`'"
    Public UntilThisManyChars As Short = 5
    Public UntilTheseWords As String
    Public ExtractMask As Boolean
    ''' <summary>
    ''' As with Until_EndOfLine, the 1 converts to True, so blank trimming is on unless the loaded
    ''' XML turns it off.
    ''' </summary>
    Public TrimBlanks As Boolean = 1
    Public RemoveFirstXChars As Short
    Public RemoveLastXChars As Short
    Public FieldType As Short
    Public SBScriptExtract As String
    Public SBScriptExtractEnabled As Boolean
    Public InsertInto As String
    Public InsertFieldName As String
    Public MaxLength As Short
    Public EnvironmentVarSet As Boolean
    Public EnvironmentVarName As String
    Public KeyExists As Boolean
    Public MapToOutLookContact As String
    Public Lookup As Boolean
    Public LookupConnection As String
    Public LookupSQL As String
    Public LookupField As String
    Public LookupCancelOnFail As Boolean
    Public DefaultValue As String
    Public ChangeCase As Short
    Public Validate As Boolean
    Public ValidateOption As Short
    Public ValidateLow As Decimal
    Public ValidateHigh As Decimal
    Public ValidateList As String
    Public ValidateAction As Short
    Public Block As Boolean
    Public PassToTrigger As String
    ''' <summary>
    ''' PassToSubject and PassToBody start with these percent-delimited templates and are saved and
    ''' loaded like any other field.
    ''' </summary>
    Public PassToSubject As String = "%msg_subject%"
    Public PassToBody As String = "%fieldvalue%"
    ''' <summary>
    ''' ClassName names the XML section this object writes, and it prefixes the error source passed
    ''' to SystemError.
    ''' </summary>
    Public ClassName As String = "Trigger.Field"

    ''' <summary>
    ''' This is the owning trigger. It is exposed through Parent, which accepts only the first
    ''' assignment.
    ''' </summary>
    Private myParent As clsAccountTrigger
    Public Property Parent() As clsAccountTrigger
        Get
            Return myParent
        End Get
        Set(ByVal value As clsAccountTrigger)
            ' The parent can be set only once: later sets are ignored without an error. Assigning
            ' Nothing while it is unset leaves it unset, so the next real value is still accepted.
            If myParent Is Nothing Then myParent = value
        End Set
    End Property


    Public Property [XML]() As String
        Get
            Try
                Dim myXML As New clsXML
                ' All fields are written between a section start and end named by ClassName, which
                ' is "Trigger.Field" by default.
                myXML.XMLSectionStart(ClassName)
                myXML.Append(ID, "ID")
                myXML.Append(Enabled, "Enabled")
                myXML.Append(CaseSensitive, "CaseSensitive")
                myXML.Append(CheckSubjectLine, "CheckSubjectLine")
                myXML.Append(EnvironmentVarName, "EnvironmentVarName")
                myXML.Append(EnvironmentVarSet, "EnvironmentVarSet")
                myXML.Append(ExtractBuiltIn, "ExtractBuiltIn")
                myXML.Append(ExtractBuiltInField, "ExtractBuiltInField")
                myXML.Append(FieldType, "FieldType")
                myXML.Append(InsertFieldName, "InsertFieldName")
                myXML.Append(InsertInto, "InsertInto")
                myXML.Append(KeyExists, "KeyExists")
                myXML.Append(LookFor, "LookFor")
                ' The tag spelling here is not the field name's casing. The setter reads the same
                ' tag, so both sides must keep it.
                myXML.Append(MapToOutLookContact, "MapToOutlookContact")
                myXML.Append(MaxLength, "MaxLength")
                myXML.Append(Name, "Name")
                myXML.Append(RemoveFirstXChars, "RemoveFirstXChars")
                myXML.Append(RemoveLastXChars, "RemoveLastXChars")
                myXML.Append(SBScriptExtract, "SBScriptExtract")
                myXML.Append(SBScriptExtractEnabled, "SBScriptExtractEnabled")
                myXML.Append(StartAfterLookFor, "StartAfterLookFor")
                myXML.Append(StartFromLastExtractPoint, "StartFromLastExtractPoint")
                myXML.Append(ThenLookFor, "ThenLookFor")
                myXML.Append(TrimBlanks, "TrimBlanks")
                myXML.Append(Until_AnyChars, "Until_AnyChars")
                myXML.Append(Until_EndOfBody, "Until_EndOfBody")
                myXML.Append(Until_EndOfLine, "Until_EndOfLine")
                myXML.Append(Until_NextBlankLine, "Until_NextBlankLine")
                myXML.Append(Until_TheseWords, "Until_TheseWords")
                myXML.Append(Until_ThisMany, "Until_ThisMany")
                myXML.Append(UntilAnyOfTheseChars, "UntilAnyOfTheseChars")
                myXML.Append(UntilTheseWords, "UntilTheseWords")
                myXML.Append(UntilThisManyChars, "UntilThisManyChars")
                myXML.Append(Until_EndTag, "Until_EndTag")
                myXML.Append(ExtractMask, "ExtractMask")
                myXML.Append(Lookup, "Lookup")
                myXML.Append(LookupConnection, "LookupConnectioN")
                myXML.Append(LookupSQL, "LookupSQL")
                myXML.Append(LookupField, "LookupField")
                myXML.Append(LookupCancelOnFail, "LookupCancelOnFail")
                ' ChangeCase is stored under the tag "Case", and the setter reads that tag too.
                ' Renaming the tag would stop existing XML from loading this value.
                myXML.Append(ChangeCase, "Case")
                myXML.Append(DefaultValue, "DefaultValue")
                myXML.Append(Validate, "Validate")
                myXML.Append(ValidateAction, "ValidateAction")
                myXML.Append(ValidateHigh, "ValidateHigh")
                myXML.Append(ValidateList, "ValidateList")
                myXML.Append(ValidateLow, "ValidateLow")
                myXML.Append(ValidateOption, "ValidateOption")
                myXML.Append(Block, "Block")
                myXML.Append(PassToTrigger, "PassToTrigger")
                myXML.Append(PassToBody, "PassToBody")
                myXML.Append(PassToSubject, "PassToSubject")
                myXML.XMLSectionEnd(ClassName)
                ' Assigning to the property name inside Get sets the value returned.
                XML = myXML.GetXML
            Catch
                ' Any exception while building is logged through SystemError and the getter
                ' returns an empty string. Callers therefore see a failure and an empty result
                ' alike.
                SystemError(ClassName & ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim myXML As New clsXML
                myXML.XML = Value
                ' Enabled is set to True before extraction, so that value is the starting point
                ' for the Enabled extraction below rather than whatever this instance held before.
                Enabled = True
                ' Every extraction in this class passes False, False as the last two arguments.
                myXML.Extract(ID, "ID", False, False)
                myXML.Extract(Enabled, "Enabled", False, False)
                myXML.Extract(CaseSensitive, "CaseSensitive", False, False)
                myXML.Extract(CheckSubjectLine, "CheckSubjectLine", False, False)
                myXML.Extract(EnvironmentVarName, "EnvironmentVarName", False, False)
                myXML.Extract(EnvironmentVarSet, "EnvironmentVarSet", False, False)
                myXML.Extract(ExtractBuiltIn, "ExtractBuiltIn", False, False)
                myXML.Extract(ExtractBuiltInField, "ExtractBuiltInField", False, False)
                myXML.Extract(FieldType, "FieldType", False, False)
                myXML.Extract(InsertFieldName, "InsertFieldName", False, False)
                myXML.Extract(InsertInto, "InsertInto", False, False)
                myXML.Extract(KeyExists, "KeyExists", False, False)
                myXML.Extract(LookFor, "LookFor", False, False)
                myXML.Extract(MapToOutLookContact, "MapToOutlookContact", False, False)
                myXML.Extract(MaxLength, "MaxLength", False, False)
                myXML.Extract(Name, "Name", False, False)
                myXML.Extract(RemoveFirstXChars, "RemoveFirstXChars", False, False)
                myXML.Extract(RemoveLastXChars, "RemoveLastXChars", False, False)
                myXML.Extract(SBScriptExtract, "SBScriptExtract", False, False)
                myXML.Extract(SBScriptExtractEnabled, "SBScriptExtractEnabled", False, False)
                myXML.Extract(StartAfterLookFor, "StartAfterLookFor", False, False)
                myXML.Extract(StartFromLastExtractPoint, "StartFromLastExtractPoint", False, False)
                myXML.Extract(ThenLookFor, "ThenLookFor", False, False)
                myXML.Extract(TrimBlanks, "TrimBlanks", False, False)
                myXML.Extract(Until_AnyChars, "Until_AnyChars", False, False)
                myXML.Extract(Until_EndOfBody, "Until_EndOfBody", False, False)
                myXML.Extract(Until_EndOfLine, "Until_EndOfLine", False, False)
                myXML.Extract(Until_NextBlankLine, "Until_NextBlankLine", False, False)
                myXML.Extract(Until_TheseWords, "Until_TheseWords", False, False)
                myXML.Extract(Until_ThisMany, "Until_ThisMany", False, False)
                myXML.Extract(UntilAnyOfTheseChars, "UntilAnyOfTheseChars", False, False)
                myXML.Extract(UntilTheseWords, "UntilTheseWords", False, False)
                myXML.Extract(UntilThisManyChars, "UntilThisManyChars", False, False)
                myXML.Extract(Until_EndTag, "Until_EndTag", False, False)
                myXML.Extract(ExtractMask, "ExtractMask", False, False)
                myXML.Extract(Lookup, "Lookup", False, False)
                myXML.Extract(LookupConnection, "LookupConnection", False, False)
                myXML.Extract(LookupSQL, "LookupSQL", False, False)
                myXML.Extract(LookupField, "LookupField", False, False)
                myXML.Extract(LookupCancelOnFail, "LookupCancelOnFail", False, False)
                myXML.Extract(ChangeCase, "Case", False, False)
                myXML.Extract(DefaultValue, "DefaultValue", False, False)
                myXML.Extract(Validate, "Validate", False, False)
                myXML.Extract(ValidateAction, "ValidateAction", False, False)
                myXML.Extract(ValidateHigh, "ValidateHigh", False, False)
                myXML.Extract(ValidateList, "ValidateList", False, False)
                myXML.Extract(ValidateLow, "ValidateLow", False, False)
                myXML.Extract(ValidateOption, "ValidateOption", False, False)
                myXML.Extract(Block, "Block", False, False)
                myXML.Extract(PassToTrigger, "PassToTrigger", False, False)
                myXML.Extract(PassToBody, "PassToBody", False, False)
                myXML.Extract(PassToSubject, "PassToSubject", False, False)
            Catch
                ' A failure part way through is logged and not rethrown. Fields handled by earlier
                ' Extract calls keep what those calls set, and later fields keep their previous
                ' values.
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' Each new field gets its own key from UniqueKey before any XML is loaded.
        ID = UniqueKey()
    End Sub
End Class

Public Class clsActionAttach
    Public ID As String
    ''' <summary>
    ''' ClassName is written first under the tag "Class" and also prefixes error sources. The setter
    ''' does not read it back, so it keeps this default.
    ''' </summary>
    Public ClassName As String = "Attachments"
    Public ClassDesc As String = "Process Attachments"
    Public Enabled As Boolean = True
    Public Condition As String
    Public Mask As String
    Public SaveTo As String
    Public RenameTo As String
    Public AssignTo As String
    Public Overwrite As Boolean
    Public Unique As Boolean
    Public IncludeInline As Boolean
    Public RemoveFromMsg As Boolean

    ''' <summary>
    ''' The description is built in stages: MarkupClassDesc renders ClassDesc with Condition, then
    ''' Mask, then the save details, then the removal note, and finally a closing TextBlock tag.
    ''' </summary>
    Public ReadOnly Property ActionDescription() As String
        Get
            ' With Resume Next, a step that raises an error is skipped and the description built
            ' so far is still returned.
            On Error Resume Next
            ActionDescription = MarkupClassDesc(ClassDesc, Condition) & " " & Mask
            ' The save details appear only when SaveTo is non-empty. For example, with RenameTo
            ' and AssignTo empty, Overwrite True and Unique False, this adds " Save To " plus the
            ' marked-up SaveTo and then "(Overwrite)" with no space before it.
            If Len(SaveTo) > 0 Then
                ' IIf evaluates both branches, so each MarkUp call here runs whether or not its
                ' text is used.
                ActionDescription = ActionDescription & " Save To " & MarkUp(SaveTo, SyntaxColor.Param1, False) & _
                        IIf(Len(RenameTo) > 0, " Rename To " & MarkUp(RenameTo, SyntaxColor.Param2, False), "") & _
                        IIf(Overwrite = True, MarkUp("(Overwrite)", SyntaxColor.Param3, False), "") & _
                        IIf(Unique = True, MarkUp(" (Make Unique)", SyntaxColor.Param3, False), "") & _
                        IIf(Len(AssignTo) > 0, MarkUp(" (Assign To " & AssignTo & ")", SyntaxColor.AssignToColor, False), "")
            End If
            ' The removal note does not depend on SaveTo, so it can follow the mask directly.
            If RemoveFromMsg = True Then ActionDescription = ActionDescription & MarkUp(" (Remove From Message)", SyntaxColor.Param3, False)
            ' The closing tag is added on every path, including when SaveTo is empty.
            ActionDescription = ActionDescription & "</TextBlock>"
        End Get
    End Property

    Public Property [XML]() As String
        Get
            Try
                Dim myXML As New clsXML
                ' Unlike clsTriggerField, no section start or end wraps these values; the Class
                ' tag leads the list.
                myXML.Append(ClassName, "Class")
                myXML.Append(ID, "ID")
                myXML.Append(Enabled, "Enabled")
                myXML.Append(Mask, "Mask")
                myXML.Append(SaveTo, "SaveTo")
                myXML.Append(RenameTo, "RenameTo")
                myXML.Append(AssignTo, "AssignTo")
                myXML.Append(Overwrite, "Overwrite")
                myXML.Append(Unique, "Unique")
                myXML.Append(IncludeInline, "IncludeInline")
                myXML.Append(RemoveFromMsg, "RemoveFromMsg")
                ' Condition is written with AppendXML. The setter reads it with True as the third
                ' Extract argument, the only such call in this document, so the two calls must
                ' change together.
                myXML.AppendXML(Condition, "Condition")
                XML = myXML.GetXML
            Catch
                SystemError(ClassName & ".getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' ClassName and ClassDesc are not extracted and keep their defaults after loading.
                Dim myXML As New clsXML : myXML.XML = value
                myXML.Extract(ID, "ID", False, False)
                myXML.Extract(Enabled, "Enabled", False, False)
                myXML.Extract(Mask, "Mask", False, False)
                myXML.Extract(SaveTo, "SaveTo", False, False)
                myXML.Extract(RenameTo, "RenameTo", False, False)
                myXML.Extract(AssignTo, "AssignTo", False, False)
                myXML.Extract(Overwrite, "Overwrite", False, False)
                myXML.Extract(Unique, "Unique", False, False)
                myXML.Extract(IncludeInline, "IncludeInline", False, False)
                myXML.Extract(RemoveFromMsg, "RemoveFromMsg", False, False)
                myXML.Extract(Condition, "Condition", True, False)
            Catch
                ' A failed load is logged and not rethrown. Fields set by earlier Extract calls
                ' keep those values.
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ' Each new attachment action gets its own key from UniqueKey, and the XML setter extracts
        ' ID afterwards.
        ID = UniqueKey()
    End Sub
End Class
