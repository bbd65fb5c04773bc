Namespace CodeController.Interface.BusinessEntities

    ''' <summary>Code tables by name; each value is the table's number.</summary>
    Public Enum eCodeType
        ''' <summary>Package units: Cd is a container's package unit code, LongDc its unit.</summary>
        cPackageUnitOfMeasureCode = 45
    End Enum

End Namespace
