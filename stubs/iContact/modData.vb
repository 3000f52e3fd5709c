' Stand-in for the iContact library of the product family: iContact.modData, imported by iProject.vb only;
' every name it could supply is shadowed by iProject.modData, so it is empty.
Namespace iContact

    Public Module modData
    End Module

End Namespace
