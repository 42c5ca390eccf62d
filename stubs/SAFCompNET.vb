' Stand-in for the host's import messages form (Mellaria.SAF.SAFCompNET): a window with a
' read-only, scrolling text box that shows Messages.
Imports System.Windows.Forms

Namespace Mellaria.SAF.SAFCompNET

    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly txtMessages As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Width = 640
            Height = 400
            Controls.Add(txtMessages)
        End Sub

        Public Property Messages As String
            Get
                Return txtMessages.Text
            End Get
            Set(value As String)
                txtMessages.Text = value
            End Set
        End Property

    End Class

End Namespace
