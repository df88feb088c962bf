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
  ''' Setting DialogResult to None keeps the dialog open; btnOK carries DialogResult OK, so without
  ''' this a failed check would still close the form as OK.
  ''' </summary>
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    If Len(txtUserName.Text) = 0 Then
      MsgBox("Please enter your user name!", MsgBoxStyle.Exclamation, My.Resources.app_name)
      txtUserName.Focus()
      Me.DialogResult = Windows.Forms.DialogResult.None
    ElseIf Len(txtPassword.Text) = 0 Then
      MsgBox("Please enter your password!", MsgBoxStyle.Exclamation, My.Resources.app_name)
      txtPassword.Focus()
      Me.DialogResult = Windows.Forms.DialogResult.None
    ElseIf Not txtUserName.Text = gstrUserName AndAlso Len(gstrUserName) > 0 AndAlso PromptOnChange Then
      Dim strMsg As String
      strMsg = "You have entered a different User Name." & vbCr & _
          "Synchronization must be re-initialized for the new account." & vbCr & vbCr & _
          "Is it OK to continue?"
      'warn them that synch must be reinitialized for the new account
      If MsgBox(strMsg, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, My.Resources.app_name) = MsgBoxResult.Cancel Then
        Me.DialogResult = Windows.Forms.DialogResult.None
      Else
        ' Only this path sets ChangeAcct; nothing in this form resets it.
        ChangeAcct = True
      End If
    End If
  End Sub

  Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'set their current user name if saved
    txtUserName.Text = gstrUserName
    txtPassword.Text = gstrPassword
  End Sub

End Class
End Namespace
