' Stand-in for the host's message form (Mellaria.SAF.SAFCompNET.frmImpMessagesBase): a plain
' dialog that shows Messages read-only, with Text as its caption.
Imports System.Windows.Forms

Namespace SAFCompNET
    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly MessagesBox As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Controls.Add(MessagesBox)
        End Sub

        Public Property Messages As String
            Get
                Return MessagesBox.Text
            End Get
            Set(ByVal Value As String)
                MessagesBox.Text = Value
            End Set
        End Property
    End Class
End Namespace
