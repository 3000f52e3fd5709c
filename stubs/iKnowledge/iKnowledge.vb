' Stand-in for the iKnowledge library of the product family: src/ only writes `Imports iKnowledge.iKnowledge`
' (SalesListing_Admin_2) and uses nothing from it, so this assembly only has to supply the type.
Namespace iKnowledge
    Public Module iKnowledge
    End Module
End Namespace
