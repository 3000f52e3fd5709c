' Stand-in for the iCtcFinance library of the product family: the import target `iCtcFinance.iCtcFinance`
' (SalesListing; nothing of it is used) and SecPermission, the permission kinds of the business-record
' security rows (tblBPRecTypeSecurity.Permission).
Namespace iCtcFinance

    Public Module iCtcFinance
    End Module

    ''' <summary>tblBPRecTypeSecurity.Permission values.</summary>
    Public Enum SecPermission
        ViewOnly = 1
        AddEdit = 2
        DraftOnly = 3
    End Enum

End Namespace
