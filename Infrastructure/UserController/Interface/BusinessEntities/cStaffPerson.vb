Namespace UserController.Interface.BusinessEntities

    ''' <summary>A staff person: a user of the system.</summary>
    Public Class cStaffPerson

        Public Property FirstName() As String
        Public Property MiddleInitial() As String
        Public Property LastName() As String

        ''' <summary>E.g. "Jr."; empty when there is none.</summary>
        Public Property LastNameSuffix() As String
    End Class

End Namespace
