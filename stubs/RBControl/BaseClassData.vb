' Stand-in for the RBControl framework: the data objects' base, with edit, nested edit, cancel and save.
Imports Microsoft.Data.Sqlite

Public Class BaseClassData
    ''' <summary>Nothing until the object is first saved.</summary>
    Public Property ID As Integer?
    Public ReadOnly Property editMode As Boolean
    Public Property editedByObject As BaseClassData

    ''' <summary>The object's kind and ID, for messages.</summary>
    Public ReadOnly Property translatedDocumentName As String
        Get
            Return Me.GetType().Name & " " & ID
        End Get
    End Property

    ''' <summary>The values remembered by BeginEdit, by property name.</summary>
    Protected editValues As Dictionary(Of String, Object)
    ''' <summary>The objects tied to this one's edit, in the order their nested edits began.</summary>
    Protected ReadOnly nestedObjects As New List(Of BaseClassData)

    Public Sub BeginEdit(editor As BaseClassData)
        editValues = ObjectCreationManager.storedProperties(Me.GetType()).ToDictionary(Function(p) p.Name, Function(p) p.GetValue(Me))
        editedByObject = editor
        _editMode = True
    End Sub

    ''' <summary>Begins an edit that is saved and cancelled with the parent's.</summary>
    Public Sub BeginNestedEdit(parent As BaseClassData, withParentSave As Boolean, withParentCancel As Boolean, readOnlyEdit As Boolean)
        BeginEdit(parent)
        parent.nestedObjects.Add(Me)
    End Sub

    ''' <summary>Puts back the remembered values of this object and its nested objects and ends their edit.</summary>
    Public Sub CancelEdit(editor As BaseClassData)
        If editMode Then
            For Each value In editValues
                Me.GetType().GetProperty(value.Key).SetValue(Me, value.Value)
            Next
        End If
        For Each nested In nestedObjects.ToList()
            nested.CancelEdit(Me)
        Next
        endEdit()
    End Sub

    Private Sub endEdit()
        _editMode = False
        nestedObjects.Clear()
    End Sub

    ''' <summary>Writes the object and its nested objects in one transaction; Nothing when that fails.</summary>
    Public Function Save() As Integer?
        Return If(SaveObjects(New List(Of BaseClassData) From {Me}, False), ID, Nothing)
    End Function

    ''' <summary>Writes every listed object with its nested objects in one transaction. When any write
    ''' fails, nothing is written, the objects' edits are cancelled and it returns False.</summary>
    Public Shared Function SaveObjects(objects As List(Of BaseClassData), showErrors As Boolean) As Boolean
        Dim written As New Dictionary(Of BaseClassData, Integer?)
        Try
            ObjectCreationManager.inTransaction(Sub(con) objects.ForEach(Sub(obj) obj.write(con, written)))
        Catch ex As Exception
            For Each obj In written
                obj.Key.ID = obj.Value
            Next
            objects.ForEach(Sub(obj) obj.CancelEdit(obj))
            LogManager.logError(ex, "Speichern fehlgeschlagen.", True, showErrors)
            Return False
        End Try
        For Each obj In written.Keys
            ObjectCreationManager.remember(obj)
            obj.endEdit()
        Next
        Return True
    End Function

    Private Sub write(con As SqliteConnection, written As Dictionary(Of BaseClassData, Integer?))
        If written.ContainsKey(Me) Then Return
        written(Me) = ID
        ObjectCreationManager.writeRow(Me, con)
        For Each obj In savedWith()
            obj.write(con, written)
        Next
    End Sub

    ''' <summary>The objects written after this one by its save.</summary>
    Protected Overridable Function savedWith() As List(Of BaseClassData)
        Return nestedObjects
    End Function
End Class
