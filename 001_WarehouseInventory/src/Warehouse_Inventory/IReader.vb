' Nests an enum of three reader kinds inside an interface.
Namespace Warehouse_Inventory
    Public Interface IReader
        ''' <summary>
        ''' Members get implicit Integer values 0, 1 and 2 in declared order.
        ''' </summary>
        Enum ReaderType
            PersonnelDoorPortal
            OverheadDoorPortal
            Inventory
        End Enum
    End Interface
End Namespace
