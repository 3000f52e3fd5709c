' Stand-in for the JsonFx third-party library: src/ only writes `Imports JsonFx` (PJTFilesMgmt) and uses
' nothing from it, so this assembly only has to supply the namespace.
Namespace JsonFx
    Public Module JsonFxStandIn
    End Module
End Namespace
