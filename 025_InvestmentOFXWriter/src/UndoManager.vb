''' <summary>
''' Keeps bounded undo and redo histories as whole-table copies. RecordState saves the table before
''' a change and empties redo. Undo and Redo each save the current table onto the opposite stack,
''' then restore the popped copy into the same table. RecordState keeps undo at twenty copies by
''' dropping the oldest.
''' </summary>
Public Class UndoManager
    Private ReadOnly _undoStack As New Stack(Of DataTableMemento)
    Private ReadOnly _redoStack As New Stack(Of DataTableMemento)
    Private Const MaxUndoLevels As Integer = 20

    Public ReadOnly Property UndoCount As Integer
        Get
            Return _undoStack.Count
        End Get
    End Property

    Public ReadOnly Property RedoCount As Integer
        Get
            Return _redoStack.Count
        End Get
    End Property

    Public Sub RecordState(table As DataTable)
        ' A Stack cannot drop its bottom item. So it is listed newest-first, the last (oldest)
        ' entry is removed, and the rest are pushed back in reverse to keep their order. For
        ' example, 20 entries become 19, and the push below brings the count back to 20.
        If _undoStack.Count >= MaxUndoLevels Then
            Dim list = _undoStack.ToList()
            list.RemoveAt(list.Count - 1)
            _undoStack.Clear()
            For i As Integer = list.Count - 1 To 0 Step -1
                _undoStack.Push(list(i))
            Next
        End If
        _undoStack.Push(New DataTableMemento(table))
        _redoStack.Clear()
    End Sub

    Public Function CanUndo() As Boolean
        Return _undoStack.Count > 0
    End Function

    Public Function CanRedo() As Boolean
        Return _redoStack.Count > 0
    End Function

    Public Sub Undo(table As DataTable)
        If CanUndo() = False Then Return
        _redoStack.Push(New DataTableMemento(table))
        _undoStack.Pop().Restore(table)
    End Sub

    Public Sub Redo(table As DataTable)
        If CanRedo() = False Then Return
        _undoStack.Push(New DataTableMemento(table))
        _redoStack.Pop().Restore(table)
    End Sub

    Private Class DataTableMemento
        Private ReadOnly _data As DataTable
        Public Sub New(table As DataTable)
            _data = table.Copy()
        End Sub

        Public Sub Restore(table As DataTable)
            ' Clearing and then merging refills the caller's own table object instead of replacing
            ' it.
            table.Clear()
            table.Merge(_data)
        End Sub
    End Class
End Class
