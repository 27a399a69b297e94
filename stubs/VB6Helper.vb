' Stand-in for the host's VB6 helper library (Mellaria.SAF.VB6Helper): hands on to Visual Basic's Format.
Namespace VB6Helper
    Public Module VB6Functions
        Public Function Vb6Format(ByVal Expression As Object, ByVal Style As String) As String
            Return Format(Expression, Style)
        End Function
    End Module
End Namespace
