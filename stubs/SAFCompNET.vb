' Stand-in for the host's message form (Mellaria.SAF.SAFCompNET.frmImpMessagesBase).
Imports System.Windows.Forms

Namespace SAFCompNET
    Public Class frmImpMessagesBase
        Inherits Form

        Public Property Messages As String
    End Class
End Namespace
