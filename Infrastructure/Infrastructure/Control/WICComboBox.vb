Namespace Infrastructure.Control

    ''' <summary>
    ''' The product's combo box: a ComboBox with the list settings the product's forms give it.
    ''' </summary>
    Public Class WICComboBox
        Inherits System.Windows.Forms.ComboBox

        Private _readOnly As Boolean

        ''' <summary>Whether the box may be left with no item chosen.</summary>
        Public Property AllowNull As Boolean

        ''' <summary>The whole list the box's items come from, inactive items included.</summary>
        Public Property MyList As Object

        ''' <summary>The active items of <see cref="MyList"/>, the ones a user may choose.</summary>
        Public Property MyActiveList As Object

        ''' <summary>What may be typed into the box.</summary>
        Public Property Type As AcceptedType

        ''' <summary>
        ''' When True the user cannot change the choice: the box is shown disabled.
        ''' </summary>
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(ByVal value As Boolean)
                _readOnly = value
                Me.Enabled = Not value
            End Set
        End Property

    End Class

End Namespace
