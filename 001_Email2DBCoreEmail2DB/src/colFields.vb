' Holds clsTriggerField objects in a VB Collection keyed by field ID, in a 1-based order that Swap
' rearranges and the lookups report. Fields arrive ready-made through Add, or are built from XML
' through AddXML, which gives each new field this collection's Parent, so Parent must be set
' before AddXML is used. Add, AddXML, Swap and the lookups send errors to SystemError, while
' Remove and Item let them reach the caller.
Option Explicit On

Imports System.Windows.Forms

Public Class colFields
    Implements IEnumerable

    Private Collection As New Collection

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Collection.GetEnumerator
    End Function

    Private myParent As clsAccountTrigger
    Public Property Parent() As clsAccountTrigger
        Get
            Parent = myParent
        End Get
        Set(ByVal Value As clsAccountTrigger)
            On Error Resume Next
            ' This is write-once: the first non-Nothing value sticks, and any later assignment is
            ' ignored.
            If myParent Is Nothing Then
                myParent = Value
            End If
        End Set
    End Property

    Public Function Add(ByRef ThisItem As clsTriggerField) As clsTriggerField
        Try
            ' A second field with the same ID makes this Add throw, so the catch reports it and
            ' returns Nothing.
            Collection.Add(ThisItem, ThisItem.ID)
            Add = ThisItem
        Catch
            Call SystemError("colFields.Add", "")
            Add = Nothing
        End Try
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = Collection.Count
        End Get
    End Property

    Public Sub Remove(ByVal Index As Integer)
        Collection.Remove(Index)
    End Sub

    Public Sub Remove(ByVal Index As String)
        Collection.Remove(Index)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsTriggerField
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String) As clsTriggerField
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Public Function AddXML(ByRef XML As String) As clsTriggerField
        Dim newField As clsTriggerField
        Try
            newField = New clsTriggerField
            newField.XML = XML
            newField.Parent = myParent
            Collection.Add(newField, newField.ID)
            AddXML = newField
        Catch
            Call SystemError("colFields.AddXML", "")
            AddXML = Nothing
        End Try
    End Function

    Public Sub Swap(ByVal x As Integer, ByVal y As Integer)
        Dim tmpFieldX As clsTriggerField
        Dim tmpFieldY As clsTriggerField
        Dim lngI As Integer
        Try
            If x = y Then
                Exit Sub
            End If
            If x < 1 Or y < 1 Then
                Exit Sub
            End If
            If x > Collection.Count Or y > Collection.Count Then
                Exit Sub
            End If
            ' The swap depends on x being the lower index. Removing y first keeps x's index valid,
            ' and reinserting at x first makes y's position count it. For example, with 5 items,
            ' x=2 and y=4, the two removals leave 3 items, tmpFieldY goes in before position 2 to
            ' make 4 items, and tmpFieldX then goes in before position 4.
            If x > y Then
                lngI = x
                x = y
                y = lngI
            End If
            tmpFieldX = Collection.Item(x)
            tmpFieldY = Collection.Item(y)
            Collection.Remove(y)
            Collection.Remove(x)
            ' Inserting before a position past the shrunken end would fail, so the item is
            ' appended instead. With 5 items, x=4 and y=5, both branches append and the pair ends
            ' at positions 4 and 5.
            If x > Collection.Count Then
                Collection.Add(tmpFieldY, tmpFieldY.ID)
            Else
                Collection.Add(tmpFieldY, tmpFieldY.ID, x)
            End If
            If y > Collection.Count Then
                Collection.Add(tmpFieldX, tmpFieldX.ID)
            Else
                Collection.Add(tmpFieldX, tmpFieldX.ID, y)
            End If
        Catch
            Call SystemError("colFields.Swap", "")
        End Try
    End Sub

    Public Function FieldsList() As String
        Try
            Dim Field As clsTriggerField
            Dim sbList As New Text.StringBuilder

            For Each Field In Collection
                sbList.Append(Field.Name & vbNewLine)
            Next
            Return TrimEndCharacter(sbList.ToString, 2)
        Catch
            Call SystemError("colFields.FieldsList", "")
            Return ""
        End Try
    End Function

    Public Function FieldsGridComboList() As String
        Try
            Dim Field As clsTriggerField
            Dim sbList As New Text.StringBuilder

            For Each Field In Collection
                ' Each field becomes a %Name% token followed by a pipe, the same %...% form that
                ' colMSGFields.FieldNoFromName unwraps.
                sbList.Append("%" & Field.Name & "%|")
            Next
            Return TrimEndCharacter(sbList.ToString, 0)
        Catch
            Call SystemError("colFields.FieldsGridComboList", "")
            Return ""
        End Try
    End Function

    Public Function FieldNoFromID(ByVal ID As String) As Integer
        Dim Field As clsTriggerField
        Dim FieldNo As Integer
        Try
            ' Returns the 1-based position of the first field whose ID equals the trimmed
            ' argument, compared case-sensitively, or 0 when none does.
            ID = ID.Trim
            For Each Field In Collection
                FieldNo = FieldNo + 1
                If Field.ID = ID Then
                    FieldNoFromID = FieldNo
                    Exit Function
                End If
            Next
        Catch
            Call SystemError("colFields.FieldNoFromID", "")
        End Try
    End Function

    Public Function FieldNoFromName(ByVal Name As String) As Integer
        Dim Field As clsTriggerField
        Dim FieldNo As Integer
        Try
            ' Matching ignores case, but only the argument is trimmed, so a stored name with
            ' spaces around it never matches.
            Name = Name.ToLower.Trim
            For Each Field In Collection
                FieldNo = FieldNo + 1
                If Field.Name.ToLower = Name Then
                    FieldNoFromName = FieldNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colFields.FieldNoFromName", "")
        End Try
    End Function

    Public Function FieldPosition(ByRef ForField As clsTriggerField) As Short
        Dim Counter As Short

        Try

            For Counter = 1 To Collection.Count
                ' Matches by object identity rather than by ID or name, and returns 0 when the
                ' object is not in the collection.
                If Collection(Counter) Is ForField Then
                    FieldPosition = Counter
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colActions.FieldPosition", "")
        End Try
    End Function

End Class
