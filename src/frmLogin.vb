Option Strict On
Option Explicit On 

Imports System.Windows.Forms
Namespace CrmSynchAddIn
Public Class frmLogin

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

  Friend ChangeAcct As Boolean = False
  Friend PromptOnChange As Boolean = True

  ''' <summary>
  ''' btnOK carries no DialogResult: the dialog closes with OK only when the checks pass, and a failed
  ''' check leaves it open.
  ''' </summary>
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    If Len(txtUserName.Text) = 0 Then
      MsgBox("Please enter your user name!", MsgBoxStyle.Exclamation, My.Resources.app_name)
      txtUserName.Focus()
      Exit Sub
    ElseIf Len(txtPassword.Text) = 0 Then
      MsgBox("Please enter your password!", MsgBoxStyle.Exclamation, My.Resources.app_name)
      txtPassword.Focus()
      Exit Sub
    ElseIf Not txtUserName.Text = gstrUserName AndAlso Len(gstrUserName) > 0 AndAlso PromptOnChange Then
      Dim strMsg As String
      strMsg = "You have entered a different User Name." & vbCr & _
          "Synchronization must be re-initialized for the new account." & vbCr & vbCr & _
          "Is it OK to continue?"
      'warn them that synch must be reinitialized for the new account
      If MsgBox(strMsg, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, My.Resources.app_name) = MsgBoxResult.Cancel Then
        Exit Sub
      Else
        ' Only this path sets ChangeAcct; nothing in this form resets it.
        ChangeAcct = True
      End If
    End If
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'set their current user name if saved
    txtUserName.Text = gstrUserName
    txtPassword.Text = gstrPassword
  End Sub

End Class
End Namespace
