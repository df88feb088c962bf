Public Class LoginFormTests

  Private Const AppName As String = "Dynamics CRM Synch "

  ''' <summary>A frmLogin that, once it has loaded the saved credentials, has these typed in.</summary>
  Private Shared Function Typing(user As String, password As String, Optional promptOnChange As Boolean = True) As frmLogin
    Dim frm As New frmLogin With {.PromptOnChange = promptOnChange}
    AddHandler frm.Load, Sub()
                           frm.txtUserName.Text = user
                           frm.txtPassword.Text = password
                         End Sub
    Return frm
  End Function

  ''' <summary>OK, then OK on the message: the dialog stays open until the user cancels it.</summary>
  <Theory>
  <InlineData("", "secret")>
  <InlineData("jdoe", "")>
  Public Sub OkStaysOpenWhileUserNameOrPasswordIsEmpty(user As String, password As String)
    gstrUserName = "" : gstrPassword = ""
    Using frm = Typing(user, password), answer As New ModalAnswer("OK", "OK", "Cancel")
      Assert.Equal(DialogResult.Cancel, frm.ShowDialog())
      Assert.Equal({frm.Text, AppName, frm.Text}, answer.Captions)
      Assert.False(frm.ChangeAcct)
      Assert.Equal("", gstrUserName)
    End Using
  End Sub

  ''' <summary>
  ''' A user name other than the saved one asks first (unless PromptOnChange is off): Cancel keeps
  ''' the dialog open (the user then cancels it), OK closes it with ChangeAcct set. The dialog writes no
  ''' global itself.
  ''' </summary>
  <Theory>
  <InlineData("", "jdoe", True, "OK", DialogResult.OK, False, 1)>
  <InlineData("jdoe", "jdoe", True, "OK", DialogResult.OK, False, 1)>
  <InlineData("jdoe", "asmith", False, "OK", DialogResult.OK, False, 1)>
  <InlineData("jdoe", "asmith", True, "Cancel", DialogResult.Cancel, False, 3)>
  <InlineData("jdoe", "asmith", True, "OK", DialogResult.OK, True, 2)>
  Public Sub ChangedUserNameAsksBeforeChangingAccount(saved As String, typed As String, prompt As Boolean,
                                                      reply As String, result As DialogResult,
                                                      changed As Boolean, windows As Integer)
    gstrUserName = saved : gstrPassword = "old"
    Using frm = Typing(typed, "new", prompt), answer As New ModalAnswer("OK", reply, "Cancel")
      Assert.Equal(result, frm.ShowDialog())
      Assert.Equal(changed, frm.ChangeAcct)
      ' The dialog, the question if asked, and the dialog again where it stays open.
      Assert.Equal(windows, answer.Captions.Count)
      Assert.Equal(saved, gstrUserName)
      Assert.Equal("old", gstrPassword)
    End Using
  End Sub
End Class
