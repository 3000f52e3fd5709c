' Stand-in for the iControls library of the product family: iMLTabs (tab strip, only declared by iProject),
' DataField with its FieldType codes (tblPJTFieldNames.FieldType) and modControls (imported only).
Imports System.Web.UI.WebControls

Namespace iControls

    Public Class iMLTabs
        Inherits WebControl
    End Class

    Public Class DataField
        ' Codes of tblPJTFieldNames.FieldType, the same as IGWebAppSecure.FldType where both name a kind
        ' (1 DateOnly, 2 Number, 3 Currency, 4 DateTime, 5 LookupValue, 6 LongText, 7 CapsOnly = NRIC);
        ' 0 (category rows, unknown codes) is plain text.
        Public Enum FieldType
            ftDate = 1
            ftNum = 2
            ftCur = 3
            ftDateTime = 4
            ftListValue = 5
            ftLongText = 6
            ftNRIC = 7
            ftFIN = 8
            ftPickLookup = 9
            ftLink = 10
        End Enum
    End Class

    Public Module modControls
    End Module

End Namespace
