Imports System.IO
Imports System.Text
Public Class clsXML

  '===============================================================================	
  ' CLASS clsXML
  '
  ' NAME
  '   clsXML		
  '
  ' FUNCTION
  '	  Class to manage XML data.
  '
  ' NOTES		
  '===============================================================================	

  '-------------------------------------------------------------------------------
  ' Variables 
  '-------------------------------------------------------------------------------
  Private XMLPointer As Integer = 1                 ' The position in the XML for searches
  Private XMLLower As String = ""                   ' Lower case version of the XML for searching
  Private XMLLoweredLength As Integer = 0           ' Length of the lowered XML
  Private XMLLowered As Boolean = False             ' Lowered
  Private XMLRM As New Text.StringBuilder           ' Our XML as we build it.
  Private XMLRMInited As Boolean = False           ' Indicates XMLRM has been initialised
  Private XMLLevel As Integer = 0                   ' Indentation level.
  Private XMLString As String = ""                  ' This variable is loaded with the XML file to be processed.
  Private XMLExtractUntil As String = ""            ' If set, indicates that Extraction should not read past this header. Is reset after each new XML.
  Private XMLExtractUntilPOS As Integer = 0         ' If greater than zero, indicates the extract must not read past this position
  Private XMLTerminator As String = vbLf             ' Indicates whether vbCrLf, vbLf, vbCr or '' is used to
  ' terminate a line in the XML generation.
  Private XPString As String = ""                   ' Extracted values by type
  Private XPShort As Short = 0
  Private XPInteger As Integer = 0
  Private XPLong As Long = 0
  Private XPDate As Date
  Private XPBoolean As Boolean
  Private XPSingle As Single = 0
  Private XPDouble As Double = 0

  '-----------------------------------------------------------------------------
  ' Public properties
  '-----------------------------------------------------------------------------

  ' The Text terminator in the XML
  Public Property LineTerminator() As String
    Get
      LineTerminator = XMLTerminator
    End Get
    Set(ByVal Value As String)
      XMLTerminator = Value
    End Set
  End Property

  ' XML to process.
  Public Property XML() As String
    Get
      XML = XMLString
    End Get
    Set(ByVal Value As String)
      ' A nonzero length counts as True. Tabs and line feeds are stripped because they are only
      ' indentation and line breaks from the writer. Line breaks inside values are stored as
      ' "#xA;", so none are lost.
      If Value.Length Then
        XMLString = Value
        XMLString = Replace(XMLString, vbTab, "")
        XMLString = Replace(XMLString, vbLf, "")
        XMLString = Trim$(XMLString)
      Else
        XMLString = ""
      End If
      ' This clears the lowered copy and rewinds the pointer so the next Extract searches the new
      ' text from the start.
      XMLLowered = False
      XMLLower = Nothing
      XMLLevel = 0
      XMLPointer = 1
    End Set
  End Property

  ' Return the contents of the XML
  Public Function GetXML() As String
    On Error Resume Next
    GetXML = XMLRM.ToString
  End Function


  '-----------------------------------------------------------------------------
  ' Extract the value from the XML for an element and assign to Var. Return true
  ' if extraction was sucessful or false if the element does not exist.
  '-----------------------------------------------------------------------------
  Public Function Extract(ByRef Var As Object, ByVal Element As String, Optional ByVal IsXML As Boolean = False, Optional ByVal IsPassword As Boolean = False) As Boolean
    Dim E As String                             ' Data extracted
    Dim S1 As Integer                           ' Start of search
    Dim S2 As Integer                           ' End of search

    ' Set string extract until var and pointers
    Try
      If Not XMLLowered Then
        XMLLower = XMLString.ToLower
        XMLLoweredLength = XMLLower.Length
        XMLLowered = True
      End If

      ' Check if ExtractUntil exists.
      If XMLExtractUntil.Length > 0 And XMLExtractUntilPos = 0 Then
        ' The stop position is looked up once per ExtractUntil setting, from the start of the XML.
        ' If the header is not present, the limit is dropped.
        XMLExtractUntilPos = InStr(1, XMLLower, XMLExtractUntil)
        If XMLExtractUntilPos = 0 Then XMLExtractUntil = ""
      End If

      ' Exit if at end of file
      If XMLPointer >= XMLLoweredLength Then
        Var = NullVar(Var)
        Extract = False
        Exit Function
      End If

      ' Find the start and end of the element
      Element = Element.ToLower
      ' The search runs from XMLPointer, so elements must be extracted in the order they appear.
      ' An element lying before the pointer is reported as missing. Offsets come from the lowered
      ' copy but the value is cut from XMLString, so matching ignores case while the value keeps
      ' its case.
      S1 = InStr(XMLPointer, XMLLower, "<" & Element & ">")
      ' An element that starts after the ExtractUntil header is treated as absent.
      If XMLExtractUntilPos > 0 And S1 > XMLExtractUntilPos Then S1 = 0
      If S1 > 0 Then
        S2 = InStr(S1 + 1, XMLLower, "</" & Element & ">")
        If S2 > 0 Then
          ' For "<a>xy</a>" and Element "a", S1 = 1, the value starts at 1 + 1 + 2 = 4 and S2 = 6,
          ' so the length is 6 - 4 = 2 and the value is "xy".
          E = Mid$(XMLString, S1 + Element.Length + 2, S2 - (S1 + Element.Length + 2))
          ' This moves the pointer just past the closing tag. In the example above, "</a>"
          ' occupies positions 6 to 9, so the pointer becomes 6 + 1 + 3 = 10.
          XMLPointer = S2 + Element.Length + 3
          Extract = True
        Else
          Var = NullVar(Var)
          Extract = False
          Exit Function
        End If
      Else
        Var = NullVar(Var)
        Extract = False
        Exit Function
      End If

      ' Assign the data
      If IsPassword Then
        ' The "enc:" prefix is written by AppendPassword. A value without it is read as plain
        ' text, so unencrypted passwords still load.
        If Mid$(E, 1, 4) = "enc:" Then
          Var = DecryptString(Mid$(E, 5), "")
        Else
          Var = XPVar(Var, E)
        End If
      Else
        If Not IsXML Then
          Var = XPVar(Var, E)
        Else
          ' XML content is returned raw, with no unescaping, so it can be loaded into another
          ' clsXML.
          Var = E
        End If
      End If
    Catch
      SystemError("XML.Extract", "")
    End Try

  End Function

  '-----------------------------------------------------------------------------
  ' Element at which extraction stops. Extraction does not read past the first
  ' occurrence of this element in the XML.
  '-----------------------------------------------------------------------------
  Public Property ExtractUntil() As String
    Get
      ExtractUntil = XMLExtractUntil
    End Get
    Set(ByVal Value As String)
      If Value.Length > 0 Then
        ' The value is stored lowered and wrapped in angle brackets, and the getter returns that
        ' form. For example, setting "Rules" reads back as "<rules>".
        XMLExtractUntil = "<" & Value.ToLower & ">"
      Else
        XMLExtractUntil = ""
      End If
      ' This forces the stop position to be looked up again on the next Extract.
      XMLExtractUntilPos = 0
    End Set
  End Property

  ' Extract data into var based on the type of the variable as passed in and return the value
  Private Function XPVar(ByRef Var As Object, ByVal Data As String) As Object
    Try
      ' The target type comes from the current value of Var, so callers must pass an initialised
      ' variable. Nothing falls to Case Else. A failed conversion is caught and yields Nothing.
      Select Case VarType(Var)
        Case VariantType.String
          XPString = Data
          If XPString.Length > 0 Then
            ' Hex decoding comes first because Append applies UEncode last, after escaping.
            XPString = UDecode(XPString)
            If InStr(1, XPString, "&") > 0 Then
              XPString = Replace$(XPString, "&apos;", "'")
              XPString = Replace$(XPString, "&quot;", """")
              XPString = Replace$(XPString, "&lt;", "<")
              XPString = Replace$(XPString, "&gt;", ">")
              XPString = Replace$(XPString, "&amp;", "&")
            End If
            If InStr(1, XPString, "#") > 0 Then
              XPString = Replace$(XPString, "#xD;", vbCr)
              XPString = Replace$(XPString, "#xA;", vbLf)
              XPString = Replace$(XPString, "#x9;", vbTab)
              XPString = Replace$(XPString, "#1A;", Chr(26))
            End If
          End If
          XPVar = XPString

        Case VariantType.Short
          XPShort = CShort(Data)
          XPVar = XPShort

        Case VariantType.Integer
          XPInteger = CInt(Data)
          XPVar = XPInteger

        Case VariantType.Long
          XPLong = CLng(Data)
          XPVar = XPLong

        Case VariantType.Single
          XPSingle = CSng(Data)
          XPVar = XPSingle

        Case VariantType.Double
          XPDouble = CDbl(Data)
          XPVar = XPDouble

        Case VariantType.Date
          XPDate = CDate(Data)
          XPVar = XPDate

        Case VariantType.Boolean
          XPBoolean = CBool(Data)
          XPVar = XPBoolean

        ' Untyped targets get entity and line-break unescaping only, with no hex decoding and no
        ' Chr(26) restore.
        Case Else
          XPString = Data
          If XPString.Length > 0 Then
            XPString = Replace$(XPString, "&apos;", "'")
            XPString = Replace$(XPString, "&quot;", """")
            XPString = Replace$(XPString, "&lt;", "<")
            XPString = Replace$(XPString, "&gt;", ">")
            XPString = Replace$(XPString, "&amp;", "&")
            XPString = Replace$(XPString, "#xD;", vbCr)
            XPString = Replace$(XPString, "#xA;", vbLf)
            XPString = Replace$(XPString, "#x9;", vbTab)
          End If
          XPVar = XPString
      End Select
    Catch
      SystemError("clsXML.XPVar", "")
      Return Nothing
    End Try
  End Function

  ' Null var to type
  Private Function NullVar(ByRef Var As Object) As Object
    On Error Resume Next
    ' Select Case
    Select Case VarType(Var)
      ' Returns an empty value of the same type so the caller's variable keeps its type when the
      ' element is missing.
      Case VariantType.String : NullVar = ""
      Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Currency, VariantType.Decimal, VariantType.Long : NullVar = 0
      Case VariantType.Date : NullVar = Date.MinValue
      Case VariantType.Boolean : NullVar = False
      Case Else : NullVar = ""
    End Select
  End Function

  '-----------------------------------------------------------------------------
  ' Append a single element to the XML. It is assumed the data is not XML and
  ' if required has to be represented as XML (no &<>"' for example unless these
  ' are HTML or XML strings).
  '-----------------------------------------------------------------------------
  Public Sub Append(ByVal Data As Object, ByVal Name As String)
    Try
      Select Case VarType(Data)
        Case VariantType.String
          If CStr(Data).Length Then
            ' "&" must be escaped first; otherwise the "&" inside entities added by later lines
            ' would be escaped again.
            Data = Replace(CStr(Data), "&", "&amp;")
            Data = Replace(CStr(Data), "'", "&apos;")
            Data = Replace(CStr(Data), """", "&quot;")
            Data = Replace(CStr(Data), "<", "&lt;")
            Data = Replace(CStr(Data), ">", "&gt;")
            Data = Replace(CStr(Data), vbTab, "#x9;")
            Data = Replace(CStr(Data), vbCr, "#xD;")
            Data = Replace(CStr(Data), vbLf, "#xA;")
            Data = Replace(CStr(Data), Chr(26), "#1A;")
            ' Encoding runs after escaping so that the escape sequences are also covered by the
            ' hex form.
            Data = UEncode(CStr(Data))
          Else
            ' Empty strings, zero integers and False booleans are not written at all. On reading,
            ' the missing element gives "", 0 or False through NullVar, so the round trip returns
            ' the same value.
            Exit Sub
          End If

        Case VariantType.Date
          ' Dates are written in a fixed, culture-independent layout.
          Data = Format(Data, "yyyy-MM-dd HH:mm:ss")

        Case VariantType.Short, VariantType.Integer, VariantType.Currency, VariantType.Long
          If Data = 0 Then Exit Sub

        Case VariantType.Boolean
          If Data = True Then
            ' True is stored as -1, which CBool reads back as True.
            Data = -1
          Else
            Exit Sub
          End If

      End Select

      ' Write the data
      XMLRM.Append(XMLIndent() & "<" & Name & ">" & CStr(Data) & "</" & Name & ">" & XMLTerminator)
    Catch
      SystemError("XML.Append", "")
    End Try
  End Sub

  '-----------------------------------------------------------------------------
  ' Append a single string as an encrypted element to the XML.
  '-----------------------------------------------------------------------------
  Public Sub AppendPassword(ByVal Data As String, ByVal Name As String)
    Try
      If Len(Data) > 0 Then
        ' An empty password writes no element.
        XMLRM.Append(XMLIndent() & "<" & Name & ">enc:" & EncryptString(Data, "") & "</" & Name & ">" & XMLTerminator)
      End If
    Catch
      SystemError("XML.AppendPassword", "")
    End Try
  End Sub
  
  ' Append XML to the XML file loaded or created. If SectionName is specified, it is used
  ' as an XMLSectionStart / End wrapper. Note the XML appended should be well formed.
  ' An attempt is made to place the XML at the same indentation level as is current
  ' (as governed by XMLSectionStart calls). Empty lines in the XML added are dropped.
  Public Sub AppendXML(ByRef XML As String, Optional ByVal SectionName As String = "")
    Dim XMLs() As String                          ' XML object split into lines
    Dim XMLItem As String                         ' XML line item
    Dim N As Long                                 ' Index for searches

    Try
      If Len(XML) > 0 Then
        If SectionName.Length > 0 Then XMLSectionStart(SectionName)
        XMLs = Split(XML, vbLf)
        For N = 0 To UBound(XMLs)
          ' Trimming removes old indentation and any vbCr, and the line is then re-indented to the
          ' current level.
          XMLItem = XMLs(N).Trim
          If XMLItem.Length > 0 Then XMLRM.Append(XMLIndent() & XMLItem & XMLTerminator)
        Next N
        If SectionName.Length > 0 Then XMLSectionEnd(SectionName)
      End If

    Catch
      SystemError("XML.AppendXML", "")
    End Try
  End Sub

  '-----------------------------------------------------------------------------
  ' Add the standard XML header string.
  '-----------------------------------------------------------------------------
  Public Sub XMLAddHeader()
    XMLRM.Append("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & XMLTerminator)
  End Sub

  '-----------------------------------------------------------------------------
  ' Create a new XMLRM if it has not been initialised yet.
  '-----------------------------------------------------------------------------
  Private Sub XMLInit()
    Try
      If XMLRMInited = False Then
        XMLRM = New System.Text.StringBuilder
        XMLRMInited = True
      End If
    Catch
      SystemError("XMLInit", "")
    End Try
  End Sub

  '-----------------------------------------------------------------------------
  ' Return the indent string
  '-----------------------------------------------------------------------------
  Private Function XMLIndent() As String
    ' Indentation is added only for vbLf-terminated output. Other terminators give unindented
    ' lines.
    If XMLLevel > 0 And XMLTerminator = vbLf Then
      Return New String(vbTab, XMLLevel)
    Else
      Return ""
    End If
  End Function

  '-----------------------------------------------------------------------------
  ' Start a section in the XML.
  '-----------------------------------------------------------------------------
  Public Sub XMLSectionStart(ByVal Name As String)
    Try
      XMLRM.Append(XMLIndent() & "<" & Name & ">" & XMLTerminator)
      XMLLevel += 1
    Catch
      SystemError("XMLSectionStart", "")
    End Try
  End Sub

  '-----------------------------------------------------------------------------
  ' End a section in the XML.
  '-----------------------------------------------------------------------------
  Public Sub XMLSectionEnd(ByVal Name As String)
    Try
      ' The level is lowered before writing so the closing tag lines up with its opening tag. It
      ' never goes below zero.
      If XMLLevel > 0 Then XMLLevel -= 1
      XMLRM.Append(XMLIndent() & "</" & Name & ">" & XMLTerminator)
    Catch
      SystemError("XMLSectionEnd", "")
    End Try
  End Sub

  '-----------------------------------------------------------------------------
  ' Read a file in as the XML
  '-----------------------------------------------------------------------------
  Public Function XMLReadFile(ByVal FileName As String) As Boolean
    Try
      If Not My.Computer.FileSystem.FileExists(DDFPath & FileName) Then Return False
      ' Assigning through the XML property strips tabs and line feeds and resets the search state.
      XML = My.Computer.FileSystem.ReadAllText(DDFPath & FileName)
      ' A missing or empty file returns False.
      If XML.Length > 0 Then Return True
    Catch
      SystemError("XMLReadFile", "")
    End Try
  End Function

  ' Write out the XML to a file
  Public Function XMLWriteFile(ByVal FileName As String) As Boolean
    Try
      ' This writes the content built by Append (see GetXML). Any existing file is overwritten.
      My.Computer.FileSystem.WriteAllText(DDFPath & FileName, GetXML, False)
    Catch
      SystemError("XMLWriteFile", "")
    End Try
  End Function

  '-------------------------------------------------------------------------------
  ' Function to encode text into Unicode and return into CP850.
  '-------------------------------------------------------------------------------
  Private Function UEncode(ByVal Text As String) As String
    On Error Resume Next
    Dim N As Integer                        ' Position in text
    Dim C As Integer                        ' Value of current position
    Dim C2 As String                        ' Four characters of result
    Dim N2 As StringBuilder                       ' Result
    Dim DoUnicode As Boolean                ' True if convert to unicode is necessary

    ' Check for any unicode first
    For N = 1 To Text.Length
      C = AscW(Mid$(Text, N, 1))
      ' The string is converted only if some character is above 255. Otherwise it is returned
      ' unchanged.
      If C > 255 Or C < 0 Then
        DoUnicode = True
        Exit For
      End If
    Next N

    ' Do unicode conversion if required.
    If DoUnicode Then
      N2 = New StringBuilder
      For N = 1 To Text.Length
        C = AscW(Mid$(Text, N, 1))
        ' Every character becomes exactly four hex digits, with Chr(2) as the marker. For example,
        ' "A中" becomes Chr(2) & "0041" & "4E2D".
        C2 = "0000" & Hex(C)
        C2 = Right$(C2, 4)
        N2.Append(C2)
      Next N
      Return Chr(2) & N2.ToString
    Else
      Return Text
    End If

  End Function

  '-------------------------------------------------------------------------------
  ' Function to decode Unicode into Unicode. If text does not start with
  ' a status number then it just returns what is passed.
  '-------------------------------------------------------------------------------
  Private Function UDecode(ByVal Text As String) As String
    On Error Resume Next
    Dim N As Integer              ' The character being evaluated
    Dim V As Integer              ' Value of character
    Dim UC As String              ' HEX text to convert
    Dim N2 As StringBuilder             ' Result
    ' See if we have a status number
    If Text.Length > 0 Then
      ' Only text starting with Chr(2) is treated as hex. Anything else passes through unchanged.
      If Asc(Mid$(Text, 1, 1)) = 2 Then
        ' We have a unicode (HEX) string to process
        N2 = New StringBuilder
        For N = 2 To Text.Length Step 4
          UC = Mid$(Text, N, 4)                           ' Get substring
          V = CInt(Val("&h" & UC))                        ' Convert to CP850
          ' A group that parses to zero adds no character.
          If V Then N2.Append(ChrW(V))             ' Put the CP850 equivalent char if exists
        Next N
        Return N2.ToString
      Else
        ' Not unicode.
        Return Text
      End If
    Else
      Return Text
    End If
  End Function

End Class
