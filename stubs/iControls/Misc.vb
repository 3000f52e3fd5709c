' Stand-in for the iControls library of the product family: iMLTabs (tab strip, only declared by iProject),
' DataField with its FieldType codes (tblPJTFieldNames.FieldType) and modControls (imported only).
Imports System.Web.UI.WebControls

Namespace iControls

    Public Class iMLTabs
        Inherits WebControl
    End Class

    Public Class DataField
        ' Codes of tblPJTFieldNames.FieldType; 0 (category rows, unknown codes) is plain text.
        Public Enum FieldType
            ftDate = 1
            ftNum = 2
            ftCur = 3
            ftNRIC = 4
            ftFIN = 5
            ftListValue = 6
            ftLongText = 7
            ftPickLookup = 8
            ftLink = 9
            ftDateTime = 10
        End Enum
    End Class

    Public Module modControls
    End Module

End Namespace
