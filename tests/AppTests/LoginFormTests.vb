Public Class LoginFormTests

  Private Const AppName As String = "Dynamics CRM Synch "

  ''' <summary>Shows frmLogin with the saved credentials, types into it and presses OK.</summary>
  Private Shared Function PressOk(user As String, password As String, answer As ModalAnswer,
                                  Optional promptOnChange As Boolean = True) As frmLogin
    Dim frm As New frmLogin With {.PromptOnChange = promptOnChange}
    frm.Show()
    frm.txtUserName.Text = user
    frm.txtPassword.Text = password
    frm.btnOK.PerformClick()
    Return frm
  End Function

  <Theory>
  <InlineData("", "secret")>
  <InlineData("jdoe", "")>
  <InlineData("", "")>
  Public Sub OkStaysOpenWhileUserNameOrPasswordIsEmpty(user As String, password As String)
    gstrUserName = "" : gstrPassword = ""
    Using answer As New ModalAnswer("OK"), frm = PressOk(user, password, answer)
      Assert.Equal(DialogResult.None, frm.DialogResult)
      Assert.Equal({AppName}, answer.Captions)
      Assert.False(frm.ChangeAcct)
      Assert.Equal("", gstrUserName)
    End Using
  End Sub

  ''' <summary>
  ''' A user name other than the saved one asks first (unless PromptOnChange is off): Cancel keeps
  ''' the dialog open, OK closes it with ChangeAcct set. The dialog writes no global itself.
  ''' </summary>
  <Theory>
  <InlineData("", "jdoe", True, "OK", DialogResult.OK, False, 0)>
  <InlineData("jdoe", "jdoe", True, "OK", DialogResult.OK, False, 0)>
  <InlineData("jdoe", "asmith", False, "OK", DialogResult.OK, False, 0)>
  <InlineData("jdoe", "asmith", True, "Cancel", DialogResult.None, False, 1)>
  <InlineData("jdoe", "asmith", True, "OK", DialogResult.OK, True, 1)>
  Public Sub ChangedUserNameAsksBeforeChangingAccount(saved As String, typed As String, prompt As Boolean,
                                                      reply As String, result As DialogResult,
                                                      changed As Boolean, boxes As Integer)
    gstrUserName = saved : gstrPassword = "old"
    Using answer As New ModalAnswer(reply), frm = PressOk(typed, "new", answer, prompt)
      Assert.Equal(result, frm.DialogResult)
      Assert.Equal(changed, frm.ChangeAcct)
      Assert.Equal(boxes, answer.Captions.Count)
      Assert.Equal(saved, gstrUserName)
      Assert.Equal("old", gstrPassword)
    End Using
  End Sub
End Class
