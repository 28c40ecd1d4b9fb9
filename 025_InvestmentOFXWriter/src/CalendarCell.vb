Imports System.Windows.Forms

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell
    Public Sub New()
        Style.Format = "d"
    End Sub

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        ' The editor is set up for every cell, an empty one (no date) too. Mono's text box cell puts
        ' a text box of its own in as the editor; the picker is set only where it is the editor.
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        If TypeOf DataGridView.EditingControl Is CalendarEditingControl Then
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
