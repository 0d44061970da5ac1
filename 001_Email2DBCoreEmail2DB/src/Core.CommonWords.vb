' Supplies a stop-word test for the Core module. CommonWord lowercases its input and returns True
' only when it equals one of a fixed set of everyday English words, greetings, sign-offs, email
' and support terms, or the markup fragment "!--". The tpSyntax structure bundles string fields
' that describe one tokenised statement, such as a condition, a label, up to three parameters, a
' comment and a colour to assign.
Imports System.Drawing

Imports Chilkat
Imports System.Windows.Forms

Partial Public Module Core

    Public Function CommonWord(ByVal Word As String) As Boolean
        On Error Resume Next

        'Select Case
        Select Case Word.ToLower
            ' Matching ignores case because the word is lowercased before comparison, so "The" and
            ' "THE" both return True. The word is not trimmed, so " the" with a leading space
            ' falls through to Case Else and returns False.
            Case "the", "of", "to"
                Return True
            Case "and", "a", "in"
                Return True
            Case "is", "it", "you"
                Return True
            Case "me", "that", "he"
                Return True
            Case "was", "your", "has"
                Return True
            Case "him", "her", "his"
                Return True
            Case "for", "on", "are"
                Return True
            Case "with", "as", "i"
                Return True
            Case "his", "they", "be"
                Return True
            Case "at", "one", "have"
                Return True
            Case "this", "not", "off"
                Return True
            Case "all", "also", "its"
                Return True
            Case "it's", "from", "or"
                Return True
            Case "had", "by", "hot"
                Return True
            Case "word", "but", "what"
                Return True
            Case "some", "we", "can"
                Return True
            Case "com", "let", "get"
                Return True
            Case "thank", "thanks", "any"
                Return True
            Case "please", "would", "like"
                Return True
            Case "our", "hi", "dear"
                Return True
            Case "hello", "use", "used"
                Return True
            Case "only", "now", "cheers"
                Return True
            Case "will", "then", "when"
                Return True
            Case "know", "need", "there"
                Return True
            Case "sent", "may", "see"
                Return True
            Case "how", "new", "just"
                Return True
            Case "should", "would", "could"
                Return True
            Case "been", "regards", "best"
                Return True
            Case "into", "here", "subject"
                Return True
            Case "other", "chat", "click"
                Return True
            Case "support", "software", "technical"
                Return True
            Case "email", "many"
                Return True
            ' The HTML comment opener counts as common, so a "!--" token left over from splitting
            ' markup is treated like a stop word.
            Case "!--"
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "Miscellaneous"


    ' Tokenisation
    Public Structure tpSyntax
        ''' <summary>
        ''' Each field holds one part of a parsed statement as plain text and stays Nothing until it
        ''' is assigned.
        ''' </summary>
        Public IfBlock As String
        Public IfVar As String
        Public IfOperator As String
        Public Label As String
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public ConditionBlock As String
        Public ConditionScript As String
        Public Comment As String
        Public AssignToColor As String
    End Structure

#End Region

End Module
