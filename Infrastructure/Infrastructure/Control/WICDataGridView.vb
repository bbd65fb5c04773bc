Imports System.Windows.Forms

Namespace Infrastructure.Control

    ''' <summary>
    ''' The product's grid: a DataGridView that knows the form's add and remove row buttons and
    ''' keeps track of the row being edited.
    ''' </summary>
    Public Class WICDataGridView
        Inherits System.Windows.Forms.DataGridView

        ''' <summary>The form's button that adds a row to the grid; the form handles its Click.</summary>
        Public Property AddRowButton As Button

        ''' <summary>The form's button that removes the current row; the form handles its Click.</summary>
        Public Property RemoveRowButton As Button

        ''' <summary>The index of the row whose cell is being edited, -1 when no cell is.</summary>
        Public Property RowEditing As Integer = -1

        ''' <summary>Whether the row being edited holds valid data; the form sets it.</summary>
        Public Property RowValid As Boolean = True

        Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
            Me.RowEditing = e.RowIndex
            MyBase.OnCellBeginEdit(e)
        End Sub

        Protected Overrides Sub OnCellEndEdit(ByVal e As DataGridViewCellEventArgs)
            Me.RowEditing = -1
            MyBase.OnCellEndEdit(e)
        End Sub

    End Class

End Namespace
