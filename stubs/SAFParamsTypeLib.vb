' Stand-in for the host's parameter store (Mellaria.SAF.SAFParamsTypeLib): names and their values.
Namespace SAFParamsTypeLib
    Public Interface ISAFParams
        Inherits IDictionary(Of String, Object)
    End Interface
End Namespace
