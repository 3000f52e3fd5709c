' Stand-in for the enumerations of the IGWebAppSecure security module of the product family, with the
' values that the iProject callers and the database rows use.
Namespace IGWebAppSecure

    ''' <summary>Security permission codes (tblPJTProjectSecurity.Permission): 1 = admin/security rows,
    ''' 4 = read (view) rows. RW is what SalesFunnel(Admin) joins on where the other listings use 4.</summary>
    Public Enum Permission
        Admin = 1
        Read = 4
        RW = 4
    End Enum

    ''' <summary>Project permission codes of the iProject module (ModName 'iProject').</summary>
    Public Enum skPJTPermission
        ViewPJTDetl = 4
    End Enum

    ''' <summary>tblPJTFieldNames.FieldType codes: 0 blank (a heading row, no input), 1 date, 2 number,
    ''' 3 currency, 4 date and time, 5 value from a list (lookup FieldDataValueList), 6 long text,
    ''' 7 text kept in capitals.</summary>
    Public Enum FldType
        blank = 0
        DateOnly = 1
        Number = 2
        Currency = 3
        DateTime = 4
        LookupValue = 5
        LongText = 6
        CapsOnly = 7
    End Enum

End Namespace
