''' <summary>
''' The date picker that edits a CalendarCell in place.
''' </summary>
Public Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl

    ''' <summary>
    ''' Set by OnValueChanged and read or cleared by the grid through EditingControlValueChanged; it
    ''' is the only state that property uses.
    ''' </summary>
    Private valueChangedFlag As Boolean = False

    Public Sub New()
        ' The short format keeps the picker's text in step with EditingControlFormattedValue,
        ' which also uses the short date form of the current culture.
        Format = DateTimePickerFormat.Short
    End Sub

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Value.ToShortDateString()
        End Get
        Set(value As Object)
            ' Values that are not strings are ignored; a string that Date.Parse cannot read throws
            ' to the grid.
            If TypeOf value Is String Then Me.Value = Date.Parse(CStr(value))
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' The context is ignored, so every context gets the same short date string.
        Return EditingControlFormattedValue
    End Function

    Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = dataGridViewCellStyle.Font
        CalendarForeColor = dataGridViewCellStyle.ForeColor
        CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

    Public Function EditingControlWantsInputKey(key As Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with KeyCode drops modifier bits, so Shift+Left is treated like Left.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                ' The picker keeps these keys, so they move within or change the date instead of
                ' moving the grid's current cell.
                Return True
            Case Else
                ' Any other key goes to the picker only when the grid does not want it.
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    ''' <summary>
    ''' Nothing is prepared, and selectAll is ignored.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' A new date never changes the control's size or place, so the grid need not
            ' reposition it.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueChangedFlag
        End Get
        Set(value As Boolean)
            valueChangedFlag = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            ' The grid's editing panel shows the picker's own cursor.
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnValueChanged(eventargs As EventArgs)
        ' Tells the grid the cell changed, so the new date is committed.
        valueChangedFlag = True
        ' The null-conditional call is skipped while no grid has been assigned to the control.
        EditingControlDataGridView?.NotifyCurrentCellDirty(True)
        ' The base call comes after the grid is told, and it raises ValueChanged for any other
        ' handlers.
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class
