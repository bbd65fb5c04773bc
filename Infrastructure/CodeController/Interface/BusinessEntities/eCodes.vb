Namespace CodeController.Interface.BusinessEntities

    ''' <summary>Code tables by name; each value is the table's number.</summary>
    Public Enum eCodes
        ''' <summary>Container sizes: AssignedCd is a container's size code, LongDc its unit.</summary>
        UnitOfMeasure = 44
    End Enum

End Namespace
