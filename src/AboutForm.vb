Namespace CrmSynchAddIn
Public Class AboutForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub


#End Region

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        'If user hits escape or enter, close
        If e.KeyChar = ChrW(System.Windows.Forms.Keys.Escape) Or _
        e.KeyChar = ChrW(System.Windows.Forms.Keys.Enter) Then
            Me.Close()
        End If
    End Sub

    'When OK clicked, close
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' btnOK carries DialogResult.Cancel and is both AcceptButton and CancelButton, so a
        ' ShowDialog call returns Cancel however the form is closed.
        Me.Close()
    End Sub

End Class
End Namespace
