' Stand-in for the iKnowledgeBase library of the product family: types that src/ only imports
' (`Imports iKnowledgeBase.modData` in PJTFilesMgmt, `Imports iKnowledgeBase.Knowledge_Article` in
' PJTListing_Admin_). Nothing of them is used, so they are empty.
Namespace iKnowledgeBase

    Public Module modData
    End Module

    Public Class Knowledge_Article
    End Class

End Namespace
