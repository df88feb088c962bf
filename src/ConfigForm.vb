Imports System.Windows.Forms

Namespace CrmSynchAddIn
Public Class ConfigForm

    ''' <summary>
    ''' Copied from the login dialog only when that dialog closes with OK; otherwise it keeps its
    ''' earlier value, which starts as False.
    ''' </summary>
    Friend ChangeAcct As Boolean = False

    ''' <summary>
    ''' Checks settings before closing. With no folder enabled, the user confirms and the credential
    ''' check is skipped; otherwise missing credentials lead to an optional login.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        If chkContacts.Checked = False And chkCalendar.Checked = False Then
            ' Yes closes the form with OK; No leaves the dialog open.
            If MsgBox("No folder is enabled for synchronizing. " & _
                        "Is that OK?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, _
                        My.Resources.app_name) = MsgBoxResult.Yes Then Me.DialogResult = DialogResult.OK
            ' Returning here skips the credential prompt, even when the user answered No.
            Exit Sub
        End If

        ' Either value counts as missing when it is empty or Nothing, since Len returns 0 for
        ' both.
        If Len(gstrUserName) = 0 Or Len(gstrPassword) = 0 Then
            If MsgBox("You must supply a user name and password to be " & _
                      "able to sync." & vbCrLf & vbCrLf & _
                      "Do you want to do that now?", MsgBoxStyle.Critical + MsgBoxStyle.Question + _
                      MsgBoxStyle.YesNo, My.Resources.app_name) = MsgBoxResult.Yes Then
                Dim frm As New frmLogin
                frm.ShowDialog(Me)
                ' Cancelling the login leaves the globals and ChangeAcct unchanged.
                If frm.DialogResult = DialogResult.OK Then
                    ChangeAcct = frm.ChangeAcct
                    gstrUserName = frm.txtUserName.Text
                    gstrPassword = frm.txtPassword.Text
                End If
                frm.Dispose()
                frm = Nothing
            End If
        End If
        ' The form closes with OK whether or not a login was entered.
        Me.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' The interval list only matters when automatic sync is on.
    ''' </summary>
    Private Sub chkAuto_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAuto.CheckedChanged
        cboInterval.Enabled = chkAuto.Checked
    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click

        Dim frm As New frmLogin
        frm.ShowDialog(Me)
        If frm.DialogResult = DialogResult.OK Then
            ChangeAcct = frm.ChangeAcct
            gstrUserName = frm.txtUserName.Text
            gstrPassword = frm.txtPassword.Text
        End If
        ' Runs even after a cancelled login, so the caption always matches the current globals.
        SetBtnLoginCaption()
        frm.Dispose()
        frm = Nothing

    End Sub

    Private Sub chkContacts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkContacts.CheckedChanged
        cboContactSync.Enabled = chkContacts.Checked
    End Sub

    Private Sub chkCalendar_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCalendar.CheckedChanged
        chkRecur.Enabled = chkCalendar.Checked
    End Sub

    ''' <summary>
    ''' CheckedChanged fires only on a change, so this reapplies the enabled states and the caption
    ''' each time the form activates. That covers check box values set before the form was shown.
    ''' </summary>
    Private Sub frmConfig_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        cboContactSync.Enabled = chkContacts.Checked
        chkRecur.Enabled = chkCalendar.Checked
        SetBtnLoginCaption()
    End Sub

    Private Sub SetBtnLoginCaption()
        ' Enter versus Edit uses the same missing-credential test as the OK button.
        If Len(gstrUserName) = 0 Or Len(gstrPassword) = 0 Then
            btnLogin.Text = "Enter CRM Sync &Login..."
        Else
            btnLogin.Text = "Edit CRM Sync &Login..."
        End If
    End Sub

End Class
End Namespace
