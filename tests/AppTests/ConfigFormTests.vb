Public Class ConfigFormTests

  <Fact>
  Public Sub BoxesEnableTheirOptions()
    Using frm As New ConfigForm
      Dim pairs = {Tuple.Create(frm.chkAuto, CType(frm.cboInterval, Control)),
                   Tuple.Create(frm.chkContacts, CType(frm.cboContactSync, Control)),
                   Tuple.Create(frm.chkCalendar, CType(frm.chkRecur, Control))}
      Assert.False(frm.cboInterval.Enabled)
      For Each pair In pairs
        pair.Item1.Checked = True
        Assert.True(pair.Item2.Enabled, pair.Item2.Name)
        pair.Item1.Checked = False
        Assert.False(pair.Item2.Enabled, pair.Item2.Name)
      Next
    End Using
  End Sub

  ''' <summary>
  ''' OK with no folder asks first and No keeps the dialog open (the user then cancels it); with a
  ''' folder but no credentials it offers the login, and declining still closes with OK.
  ''' </summary>
  <Theory>
  <InlineData(False, "jdoe", "No", DialogResult.Cancel, 3)>
  <InlineData(False, "", "Yes", DialogResult.OK, 2)>
  <InlineData(True, "", "No", DialogResult.OK, 2)>
  <InlineData(True, "jdoe", "No", DialogResult.OK, 1)>
  Public Sub OkAsksAboutNoFolderOrMissingLogin(folder As Boolean, user As String, reply As String,
                                              result As DialogResult, windows As Integer)
    gstrUserName = user : gstrPassword = user
    Using frm As New ConfigForm, answer As New ModalAnswer("OK", reply, "Cancel")
      frm.chkCalendar.Checked = folder
      Assert.Equal(result, frm.ShowDialog())
      ' The dialog, the box if any, and the dialog again where it stays open.
      Assert.Equal(windows, answer.Captions.Count)
    End Using
  End Sub

  ''' <summary>
  ''' The login button opens frmLogin on the saved credentials; only OK copies what was typed into
  ''' gstrUserName / gstrPassword (and ChangeAcct), and the button caption follows.
  ''' </summary>
  <Theory>
  <InlineData("OK", "asmith", "new", True, "Edit CRM Sync &Login...")>
  <InlineData("Cancel", "jdoe", "", False, "Enter CRM Sync &Login...")>
  Public Sub LoginButtonTakesCredentialsOnlyOnOk(reply As String, user As String, password As String,
                                                 changed As Boolean, caption As String)
    gstrUserName = "jdoe" : gstrPassword = ""
    Dim prefilled As String = Nothing
    Using frm As New ConfigForm,
          answer As New ModalAnswer(
            Sub(dlg)
              Dim login = TryCast(dlg, frmLogin)
              If dlg Is frm Then
                ' The login button first; once the login dialog has closed, Cancel.
                If prefilled Is Nothing Then frm.btnLogin.PerformClick() Else ModalAnswer.Press(frm, "Cancel")
              ElseIf login Is Nothing Then
                ModalAnswer.Press(dlg, "OK")   ' the change-of-account question
              Else
                prefilled = login.txtUserName.Text & "/" & login.txtPassword.Text
                login.txtUserName.Text = "asmith"
                login.txtPassword.Text = "new"
                ModalAnswer.Press(login, reply)
              End If
            End Sub)
      frm.ShowDialog()
      Assert.Equal("jdoe/", prefilled)
      Assert.Equal(user, gstrUserName)
      Assert.Equal(password, gstrPassword)
      Assert.Equal(changed, frm.ChangeAcct)
      Assert.Equal(caption, frm.btnLogin.Text)
    End Using
  End Sub
End Class
