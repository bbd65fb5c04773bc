Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Infrastructure.Control

    ''' <summary>
    ''' The product's grid: a DataGridView that knows the form's add and remove row buttons and
    ''' keeps track of the row being edited. It shows the columns its form designs, and its list
    ''' (combo box) columns show and take their items by display member as on Windows, where
    ''' Mono's list cells show, edit and parse the value itself.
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

        Public Sub New()
            Me.AutoGenerateColumns = False
        End Sub

        Protected Overrides Sub OnColumnAdded(ByVal e As DataGridViewColumnEventArgs)
            If TypeOf e.Column Is DataGridViewComboBoxColumn Then e.Column.CellTemplate = New ListCell()
            MyBase.OnColumnAdded(e)
        End Sub

        ''' <summary>Shows a list cell's value as the display member of its item; blank when no item has it.</summary>
        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            Dim column As DataGridViewComboBoxColumn = TryCast(Me.Columns(e.ColumnIndex), DataGridViewComboBoxColumn)
            If column IsNot Nothing AndAlso column.DataSource IsNot Nothing AndAlso e.Value IsNot Nothing Then
                Dim value As Object = e.Value
                e.Value = String.Empty
                e.FormattingApplied = True
                For Each item As Object In DirectCast(column.DataSource, IEnumerable)
                    If value.Equals(TypeDescriptor.GetProperties(item)(column.ValueMember).GetValue(item)) Then
                        e.Value = TypeDescriptor.GetProperties(item)(column.DisplayMember).GetValue(item)
                        Exit For
                    End If
                Next
            End If
            MyBase.OnCellFormatting(e)
        End Sub

        ''' <summary>
        ''' A list cell whose editor starts on the cell's item and whose edit gives the value of
        ''' the item chosen.
        ''' </summary>
        Private Class ListCell
            Inherits DataGridViewComboBoxCell

            Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
                MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
                If Me.Value IsNot Nothing Then DirectCast(Me.DataGridView.EditingControl, ComboBox).SelectedValue = Me.Value
            End Sub

            Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
                Dim editor As ComboBox = TryCast(Me.DataGridView.EditingControl, ComboBox)
                If editor IsNot Nothing AndAlso editor.SelectedValue IsNot Nothing Then Return editor.SelectedValue
                Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
            End Function
        End Class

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
