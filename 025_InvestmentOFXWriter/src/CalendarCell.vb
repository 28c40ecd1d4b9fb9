Imports System.Windows.Forms

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell
    Public Sub New()
        Style.Format = "d"
    End Sub

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        ' The editor is set up only when the formatted value parses as a date; otherwise the base
        ' initialization is skipped too.
        If IsDate(initialFormattedValue) Then
            MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
            ' The cast holds because EditType names CalendarEditingControl.
            Dim dtpControl As CalendarEditingControl = DirectCast(DataGridView.EditingControl, CalendarEditingControl)
            If (Me.Value Is Nothing) Then
                dtpControl.Value = CDate(DefaultNewRowValue)
            Else
                ' A DBNull value opens the picker at the current time.
                dtpControl.Value = CDate(If(IsDBNull(Me.Value), Date.Now, Me.Value))
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            Return GetType(Date)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            Return Date.Now
        End Get
    End Property
End Class
