' A wizard dialog that walks the user through the first synchronization of either contacts or
' calendar events: an intro panel, a two-list selection panel, a progress panel and a final panel,
' tracked by the step counter. The caller fills ItemType and the Contacts or CallBackEvents array
' before the form loads. Load copies those items into one DataTable that two filtered DataViews
' share, and the two virtual ListViews draw their rows from those views. Moving items only flips
' each row's Selected flag. On Next, the Outlook sensitivity of every listed item is written, and
' the chosen items are copied into SelectedContacts or SelectedEvents for the caller.
Namespace CrmSynchAddIn
Public Class frmInit

    ''' <summary>
    ''' Prefix added to method names to build the source string for log entries.
    ''' </summary>
    Private ClassName As String = "frmInit."

    ''' <summary>
    ''' Decides which intro texts, which source array and which result array the form uses; it must
    ''' be set before Load runs.
    ''' </summary>
    Friend ItemType As SynchType
    Friend Contacts() As com.ralvonex.outlooksync2.Contact
    Friend SelectedContacts() As com.ralvonex.outlooksync2.Contact
    Friend CallBackEvents() As com.ralvonex.outlooksync2.CallBackEvent
    Friend SelectedEvents() As com.ralvonex.outlooksync2.CallBackEvent

    ''' <summary>
    ''' Not read anywhere in this form.
    ''' </summary>
    Friend IgnoreCancel As Boolean = False

    ''' <summary>
    ''' Wizard position: 0 intro, 1 selection, 2 progress, 3 final; ShowPanel and btnNext_Click both
    ''' branch on it.
    ''' </summary>
    Private mintStep As Integer = 0
    Private mlog As Logger = gclsBase.Logger

    ''' <summary>
    ''' Single backing table for both lists; a row's Selected column decides which view, and so
    ''' which list, shows it.
    ''' </summary>
    Private mtbl As DataTable
    Private vwPrivate As DataView
    Private vwSelected As DataView

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        lvwPrivate.VirtualMode = True
        lvwSynch.VirtualMode = True

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        gclsBase.Logger.Info("btnCancel_Click", "")
        ' The step cannot be skipped, so cancelling needs a confirmation, and the shared cancel
        ' handler runs before the form closes.
        If MsgBox("You must complete this step to initiate " & ItemType.ToString & " synchronization." & vbCr _
            & "Are you sure you want to cancel?" _
            , MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.app_name) = MsgBoxResult.Yes Then
            gclsBase.InitCancel(sender, e)
            Me.Close()
        End If
    End Sub

    Private Sub frmInit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ThisMethod As String = ClassName & "frmInit_Load"

        Try

            ' The intro panel is shown directly because ShowPanel is not called on load; with an
            ' empty source this panel stays up and shows the alternate texts.
            pnl0.BringToFront()

            Me.Text = My.Resources.initial_synch & " - " & ItemType.ToString
            Dim strItemType As String = LCase(ItemType.ToString)

            If ItemType = modGlobals.SynchType.Calendar Then
                ' With nothing to choose from, the wizard jumps straight to step 3, so a single OK
                ' click goes through the Case 3 branch of btnNext_Click and returns OK without
                ' building the table.
                If CallBackEvents Is Nothing OrElse Me.CallBackEvents.Length = 0 _
                        Then
                    lblIntro0.Text = My.Resources.calendar_intro_0a
                    lblIntro1.Text = My.Resources.calendar_intro_1a
                    lblIntro2.Text = My.Resources.calendar_intro_2a
                    lblIntro3.Text = My.Resources.calendar_intro_3a
                    btnBack.Visible = False
                    btnNext.Text = "&OK"
                    mintStep = 3
                Else
                    lblIntro0.Text = My.Resources.calendar_intro_0
                    lblIntro1.Text = My.Resources.calendar_intro_1
                    lblIntro2.Text = My.Resources.calendar_intro_2
                    lblIntro3.Text = My.Resources.calendar_intro_3
                    Me.LoadTable()
                End If
            Else
                ' Same empty-source shortcut as for calendar, checked against the contacts array.
                If Contacts Is Nothing OrElse Me.Contacts.Length = 0 _
                        Then
                    lblIntro0.Text = My.Resources.contacts_intro_0a
                    lblIntro1.Text = My.Resources.contacts_intro_1a
                    lblIntro2.Text = My.Resources.contacts_intro_2a
                    lblIntro3.Text = My.Resources.contacts_intro_3a
                    btnBack.Visible = False
                    btnNext.Text = "&OK"
                    mintStep = 3
                Else
                    lblIntro0.Text = My.Resources.contacts_intro_0
                    lblIntro1.Text = My.Resources.contacts_intro_1
                    lblIntro2.Text = My.Resources.contacts_intro_2
                    lblIntro3.Text = My.Resources.contacts_intro_3
                    Me.LoadTable()
                End If
            End If
            With lvwPrivate
                .View = View.Details
                ' Each list has one visible column, kept 40 pixels narrower than the control.
                .Columns(0).Width = .Width - 40
            End With
            With lvwSynch
                .View = View.Details
                .Columns(0).Width = .Width - 40
            End With
        Catch ex As Exception
            mlog.Error(ThisMethod, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the shared table and both views. The code writes row cells by position, so the column
    ''' order here (Name, SynchID, ServerID, Selected, ArrayIndex) must stay in step with the row(0)
    ''' to row(4) assignments below.
    ''' </summary>
    Private Sub LoadTable()

        Try
            mtbl = New DataTable
            With mtbl
                .TableName = "List"
                .Columns.Add("Name", System.Type.GetType("System.String"))
                .Columns.Add("SynchID", System.Type.GetType("System.String"))
                .Columns.Add("ServerID", New Integer().GetType)
                .Columns.Add("Selected", New Boolean().GetType)
                ' ArrayIndex keeps each row's position in the source array, so after any sort or
                ' filter a row can still be mapped back to its original object.
                .Columns.Add("ArrayIndex", New Integer().GetType)

                If ItemType = SynchType.Calendar Then
                    Dim row As DataRow
                    Dim Appt As com.ralvonex.outlooksync2.CallBackEvent
                    For i As Int32 = 0 To Me.CallBackEvents.Length - 1
                        Appt = Me.CallBackEvents(i)
                        row = .NewRow
                        row(0) = Me.GetEventName(Appt)
                        row(1) = Appt.SynchID
                        row(2) = Appt.CallBackID
                        ' Every item starts unselected, so at first the whole table appears in the
                        ' private list and the synch list is empty.
                        row(3) = False
                        row(4) = i
                        .Rows.Add(row)
                    Next i

                Else
                    Dim row As DataRow
                    Dim cont As com.ralvonex.outlooksync2.Contact
                    For i As Int32 = 0 To Me.Contacts.Length - 1
                        cont = Me.Contacts(i)
                        row = .NewRow
                        row(0) = Me.GetName(cont)
                        row(1) = cont.SynchID
                        row(2) = cont.ContactID
                        row(3) = False
                        row(4) = i
                        .Rows.Add(row)
                    Next i
                End If
            End With

            vwPrivate = New DataView(mtbl)
            ' Changing a row's Selected value moves it out of one view and into the other at once,
            ' because both views filter the same table.
            vwPrivate.RowFilter = "[Selected]=False"
            vwPrivate.Sort = "[Name] ASC"
            ' The list sizes are set from the view counts here and after that are only adjusted by
            ' MoveSelected and MoveAll.
            lvwPrivate.VirtualListSize = vwPrivate.Count

            vwSelected = New DataView(mtbl)
            vwSelected.RowFilter = "[Selected]=True"
            vwSelected.Sort = "[Name] ASC"
            lvwSynch.VirtualListSize = vwSelected.Count
        Catch ex As Exception
            gclsBase.Logger.Error("frmInit.LoadTable", ex.Message)
        End Try

    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        MoveSelected(lvwPrivate, lvwSynch)
    End Sub
    Private Sub btnAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
        MoveAll(lvwPrivate, lvwSynch)
    End Sub
    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        MoveSelected(lvwSynch, lvwPrivate)
    End Sub
    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
        MoveAll(lvwSynch, lvwPrivate)
    End Sub
    ''' <summary>
    ''' Moves the highlighted rows of one list to the other by toggling Selected. The source view is
    ''' chosen by the control's name, so the names lvwPrivate and lvwSynch must not change.
    ''' </summary>
    Private Sub MoveSelected(ByVal lvSource As ListView, ByVal lvTarget As ListView)

        Dim ThisMethod As String = ClassName & "MoveSelected"
        Try
            If lvSource.SelectedIndices.Count = 0 Then
                MsgBox("Nothing selected", MsgBoxStyle.Exclamation, My.Resources.app_name)
            Else
                Dim dv As DataRowView
                ' Walks from the last selected index down. Each toggle drops a row out of the
                ' source view at once, and removing the higher positions first leaves the lower
                ' positions pointing at the same rows. For example, with positions 1 and 3
                ' selected, row 3 leaves first and row 1 is still at position 1.
                For i As Int32 = lvSource.SelectedIndices.Count - 1 To 0 Step -1
                    Dim iSelected As Int32 = lvSource.SelectedIndices(i)

                    If lvSource.Name = "lvwPrivate" Then
                        dv = vwPrivate.Item(iSelected)
                    Else
                        dv = vwSelected.Item(iSelected)
                    End If
                    dv("Selected") = Not System.Convert.ToBoolean(dv("Selected"))

                    'Fix for the refresh issue
                    With lvSource
                        ' Each moved row shrinks the source list by one and grows the target by
                        ' one, which keeps VirtualListSize equal to the two view counts.
                        .VirtualListSize = .VirtualListSize - 1
                    End With
                    With lvTarget
                        .VirtualListSize = .VirtualListSize + 1
                    End With
                Next
                lvSource.Invalidate()
                lvTarget.Invalidate()

            End If
        Catch ex As Exception
            mlog.Error(ThisMethod, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves every row of the source view to the other side by setting Selected to the target
    ''' side's value rather than toggling it.
    ''' </summary>
    Private Sub MoveAll(ByVal lvSource As ListView, ByVal lvTarget As ListView)

        Dim ThisMethod As String = ClassName & "MoveSelected"
        Try
            Dim dv As DataView
            Dim blnSelected As Boolean
            If lvSource.Name.Equals("lvwPrivate") Then
                dv = Me.vwPrivate
                blnSelected = True
            Else
                dv = Me.vwSelected
                blnSelected = False
            End If

            ' Iterates backwards for the same reason as MoveSelected: each assignment removes the
            ' row from the view being walked.
            For iRow As Int32 = dv.Count - 1 To 0 Step -1
                dv(iRow)("Selected") = blnSelected
            Next iRow

            'One row is equal to one listview item so, simply change lvTarget.VirtualListSize by the number of rows
            lvSource.VirtualListSize = 0
            ' After the loop every row of the table is on the target side, so its size is the
            ' table's full row count and the source size is zero.
            lvTarget.VirtualListSize = mtbl.Rows.Count

            lvSource.Invalidate()
            lvTarget.Invalidate()

        Catch ex As Exception
            mlog.Error(ThisMethod, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the progress animation only if the timer is not already running, so repeated calls do
    ''' not reset a bar that is already moving.
    ''' </summary>
    Friend Sub StartProgress()
        If Not Timer1.Enabled Then
            With pbFront
                .Left = 0
                .Value = 0
                .Width = pbBack.Width
                .BringToFront()
                .Visible = True
            End With
            Timer1.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Stops the timer and resets the bar's position and size without hiding it.
    ''' </summary>
    Friend Sub EndProgress()

        Timer1.Enabled = False
        With pbFront
            .Left = 0
            .Value = 0
            .Width = pbBack.Width
        End With

    End Sub
    ''' <summary>
    ''' Lets code outside the form jump to the final panel without going through the Next steps.
    ''' </summary>
    Friend Sub ShowFinal()
        mintStep = 3
        ShowPanel()
    End Sub

    ''' <summary>
    ''' Animates the bar: first it fills step by step to Maximum, then it slides right while
    ''' shrinking 20 pixels per tick until its left edge reaches the back bar's width, then it
    ''' resets and starts over. With a back bar 200 pixels wide, the slide takes 10 ticks after the
    ''' fill.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        With pbFront
            If .Value < .Maximum Then
                .PerformStep()
                .Refresh()
            ElseIf .Left < pbBack.Width Then
                .Left = .Left + 20
                .Width = .Width - 20
            Else
                .Value = 0
                .Left = 0
                .Width = pbBack.Width
            End If
        End With
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ' Guarded so that repeated Back clicks stop at the intro step instead of going below zero.
        If mintStep > 0 Then
            mintStep -= 1
        End If
        ShowPanel()

    End Sub
    Private Sub ShowPanel()

        Select Case mintStep
            Case 0
                pnl0.BringToFront()
                btnBack.Enabled = False
                btnNext.Enabled = True
            Case 1
                pnl1.BringToFront()
                btnBack.Enabled = True
                btnNext.Enabled = True
            Case 2
                If Me.ItemType = SynchType.Calendar Then
                    lblProgress.Text = "Synchronizing Appointments..."
                    lblProgress2.Text = "Assembling Outlook Appointments"
                Else
                    lblProgress.Text = "Synchronizing Contacts..."
                    lblProgress2.Text = "Assembling Outlook Contacts"
                End If
                pnl2.BringToFront()
                btnBack.Enabled = False
                btnNext.Enabled = False
            ' The final panel hides navigation and Cancel and puts the Finish button in Cancel's
            ' place, so Finish is the only way forward.
            Case 3
                pnl3.BringToFront()
                btnBack.Visible = False
                btnNext.Visible = False
                btnCancel.Visible = False
                With btnFinish
                    .Top = btnCancel.Top
                    .Left = btnCancel.Left
                    .Enabled = True
                    .Visible = True
                    .Refresh()
                End With
        End Select

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        Try
            Select Case mintStep
                Case 0 ' Step from Intro to selection screen
                    mintStep += 1
                    ShowPanel()
                ' Moves to the progress panel, which disables Back and Next, then writes the
                ' Outlook sensitivities. DoEvents lets the panel and the progress text repaint
                ' before the result arrays are built.
                Case 1 ' Step from selection to finished
                    mintStep += 1
                    ShowPanel()
                    StartProgress()
                    lblProgress.Text = "Saving selections..."
                    UpdatePrivateFlag()
                    System.Windows.Forms.Application.DoEvents()

                    If Me.ItemType = SynchType.Contacts Then
                        ' An empty selection comes back as a zero-length array, so it is handled
                        ' by the Length < 1 branch that asks whether to continue.
                        Me.SelectedContacts = Me.GetSelectedContacts
                        If Me.SelectedContacts Is Nothing Then
                            Dim Resp As MsgBoxResult = MsgBox("There are no Contacts to synchronize." & vbCrLf & "Continue anyway?" _
                                , MsgBoxStyle.Question Or MsgBoxStyle.OkCancel _
                                , My.Resources.app_name)
                            If Resp = MsgBoxResult.Ok Then
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                            Else
                                ' Cancel leaves the form open without setting DialogResult, stops
                                ' the progress bar and goes back to the selection step as Back does;
                                ' the next Next writes the sensitivities again.
                                EndProgress()
                                btnBack_Click(sender, e)
                                Exit Sub
                            End If
                        ElseIf Me.SelectedContacts.Length < 1 Then
                            Dim Resp As MsgBoxResult = MsgBox("There are no Contacts to synchronize." & vbCrLf & "Continue anyway?" _
                                , MsgBoxStyle.Question Or MsgBoxStyle.OkCancel _
                                , My.Resources.app_name)
                            If Resp = MsgBoxResult.Ok Then
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                            Else
                                EndProgress()
                                btnBack_Click(sender, e)
                                Exit Sub
                            End If
                        ElseIf Me.SelectedContacts.Length > 0 Then
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Else
                            Me.DialogResult = Windows.Forms.DialogResult.Cancel
                        End If
                    Else
                        Me.SelectedEvents = GetSelectedEvents()
                        If Me.SelectedEvents Is Nothing Then
                            Dim Resp As MsgBoxResult = MsgBox("There are no Appointments to synchronize." & vbCrLf & "Continue anyway?" _
                                , MsgBoxStyle.Question Or MsgBoxStyle.OkCancel _
                                , My.Resources.app_name)
                            If Resp = MsgBoxResult.Ok Then
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                            Else
                                EndProgress()
                                btnBack_Click(sender, e)
                                Exit Sub
                            End If
                        ElseIf Me.SelectedEvents.Length < 1 Then
                            Dim Resp As MsgBoxResult = MsgBox("There are no Appointments to synchronize." & vbCrLf & "Continue anyway?" _
                                , MsgBoxStyle.Question Or MsgBoxStyle.OkCancel _
                                , My.Resources.app_name)
                            If Resp = MsgBoxResult.Ok Then
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                            Else
                                EndProgress()
                                btnBack_Click(sender, e)
                                Exit Sub
                            End If
                        ElseIf Me.SelectedEvents.Length > 0 Then
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Else
                            Me.DialogResult = Windows.Forms.DialogResult.Cancel
                        End If

                    End If
                    ' Runs only when a DialogResult has been set; each Cancel answer above leaves
                    ' with Exit Sub before this point.
                    Me.Hide()
                Case 3 ' Step to Final
                    ' Setting DialogResult on a modal form closes it, so this is how the
                    ' empty-source OK button ends the wizard.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
            End Select

        Catch ex As Exception
            gclsBase.Logger.Error("frmInit.Next", ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Writes an Outlook sensitivity for every item based on which list it ended up in: rows in the
    ''' private view get the value 2, rows in the selected view get olNormal. Both views are sorted
    ''' by ServerID while the rows are updated, and each is then put back into name order for
    ''' display.
    ''' </summary>
    Private Sub UpdatePrivateFlag()
        Dim ThisMethod As String = ClassName & "UpdatePrivateFlag"

        Try
            Dim dv As DataRowView
            Dim i As Int32

            'Process sort following the Private/Sync flip
            'This may well be unnecessary, but it does mean we can break out of the update
            'loop as soon as it crosses over.  Otherwise the entire Contact table would
            'go through expensive loop updates!!!
            vwPrivate.Sort = "[ServerID] ASC"
            For i = 0 To vwPrivate.Count - 1
                dv = vwPrivate.Item(i)
                ' The loop ends where the rows cross over to the Sync side. No row of the Private
                ' view has Selected set, so every one of them is updated.
                If CBool(dv.Item("Selected")) Then Exit For
                modOutlook.SetSensitivity(2, dv.Item("SynchID").ToString)
            Next
            vwPrivate.Sort = "Name ASC"

            vwSelected.Sort = "[ServerID] DESC"
            For i = 0 To vwSelected.Count - 1
                dv = vwSelected.Item(i)
                modOutlook.SetSensitivity(CInt(Microsoft.Office.Interop.Outlook.OlSensitivity.olNormal), dv.Item("SynchID").ToString)
            Next
            vwSelected.Sort = "[Name] ASC"

        Catch ex As Exception
            gclsBase.Logger.Error(ThisMethod, ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the result array in the display order of the synch list. The local array shadows the
    ''' Contacts field, so Me.Contacts is used to read the source. When the selection is empty, the
    ''' bound of -1 gives a zero-length array.
    ''' </summary>
    Private Function GetSelectedContacts() As com.ralvonex.outlooksync2.Contact()
        Dim ThisMethod As String = ClassName & "GetSelectedContacts"
        Dim Contacts(vwSelected.Count - 1) As com.ralvonex.outlooksync2.Contact
        Dim id As String
        Dim arrayIndex As Int32
        Try
            For i As Int32 = 0 To vwSelected.Count - 1
                id = vwSelected.Item(i).Item("SynchID").ToString
                arrayIndex = System.Convert.ToInt32(vwSelected(i)("ArrayIndex"))
                ' ArrayIndex maps the sorted view row back to the original contact object, not to
                ' a copy rebuilt from the table.
                Contacts(i) = Me.Contacts(arrayIndex)
            Next
        Catch ex As Exception
            gclsBase.Logger.Error(ThisMethod, ex.ToString)
        End Try

        Return Contacts
    End Function

    ''' <summary>
    ''' Same mapping as GetSelectedContacts for events. The array is sized from the synch list's
    ''' item count, which in virtual mode follows VirtualListSize and is kept equal to the selected
    ''' view's count.
    ''' </summary>
    Private Function GetSelectedEvents() As com.ralvonex.outlooksync2.CallBackEvent()
        Dim ThisMethod As String = ClassName & "GetSelectedEvents"
        Dim CallBackEvents(Me.lvwSynch.Items.Count - 1) As com.ralvonex.outlooksync2.CallBackEvent
        Dim id As String
        Dim arrayIndex As Int32
        Try
            For i As Int32 = 0 To vwSelected.Count - 1
                id = vwSelected.Item(i).Item("SynchID").ToString
                arrayIndex = System.Convert.ToInt32(vwSelected(i)("ArrayIndex"))
                CallBackEvents(i) = Me.CallBackEvents(arrayIndex)
            Next
        Catch ex As Exception
            gclsBase.Logger.Error(ThisMethod, ex.ToString)
        End Try
        Return CallBackEvents
    End Function


    ''' <summary>
    ''' Builds a display name as "Last, First". A missing part leaves a bare comma, which is trimmed
    ''' away: LastName "Smith" with an empty FirstName gives "Smith," and then "Smith". An empty
    ''' LastName with FirstName "Ann" gives ", Ann" and then "Ann". If both are empty, only "," is
    ''' left, which becomes empty, and the company name is used instead.
    ''' </summary>
    Private Function GetName(ByVal thisContact As com.ralvonex.outlooksync2.Contact) As String
        Dim ThisMethod As String = ClassName & "GetName"
        Try
            Dim strName As String = Trim(thisContact.LastName & ", " & thisContact.FirstName)
            If strName.EndsWith(",") Then
                strName = strName.Substring(0, strName.Length - 1)
            ElseIf strName.StartsWith(",") Then
                strName = Trim(strName.Substring(1))
            End If
            If Len(strName) = 0 Then
                strName = thisContact.Company
            End If

            Return strName

        Catch ex As Exception
            gclsBase.Logger.Error(ThisMethod, ex.ToString)
        End Try
        ' Reached only when building the name throws an exception; the error is logged and the row
        ' gets an empty name.
        Return ""
    End Function
    ''' <summary>
    ''' Events that are not all-day show their full start date and time; all-day events show only
    ''' the short date, because their time part carries no meaning.
    ''' </summary>
    Private Function GetEventName(ByVal thisEvent As com.ralvonex.outlooksync2.CallBackEvent) As String
        With thisEvent
            If .IsAllDay = 0 Then
                Return (.EventName & " " & .CallBackStart.ToString)
            Else
                Return (.EventName & " " & .CallBackStart.ToShortDateString)
            End If
        End With
    End Function

    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub lvwPrivate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwPrivate.DoubleClick
        ' Double-clicking empty space leaves nothing selected, so the guard avoids the "Nothing
        ' selected" message box that MoveSelected would show.
        If Me.lvwPrivate.SelectedIndices.Count > 0 Then
            Me.MoveSelected(Me.lvwPrivate, Me.lvwSynch)
        End If
    End Sub
    ''' <summary>
    ''' Supplies each visible row of the private list on demand from the matching position in the
    ''' private view, using column 0, the name. Exceptions here are swallowed so that a failed
    ''' lookup does not interrupt painting.
    ''' </summary>
    Private Sub lvwPrivate_RetrieveVirtualItem(ByVal sender As Object, ByVal e As System.Windows.Forms.RetrieveVirtualItemEventArgs) Handles lvwPrivate.RetrieveVirtualItem
        Try
            ' An empty view or an index past the count leaves e.Item unset and returns early.
            If vwPrivate.Count.Equals(0) Or vwPrivate.Count < e.ItemIndex Then Exit Sub
            Dim dv As DataRowView = vwPrivate(e.ItemIndex)
            Dim lvitm As New ListViewItem(dv(0).ToString)
            lvitm.SubItems.Add("")
            e.Item = lvitm
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lvwSynch_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwSynch.DoubleClick
        If Me.lvwSynch.SelectedIndices.Count > 0 Then
            Me.MoveSelected(Me.lvwSynch, Me.lvwPrivate)
        End If
    End Sub
    ''' <summary>
    ''' Same on-demand lookup as the private list, read from the selected view.
    ''' </summary>
    Private Sub lvwSynch_RetrieveVirtualItem(ByVal sender As Object, ByVal e As System.Windows.Forms.RetrieveVirtualItemEventArgs) Handles lvwSynch.RetrieveVirtualItem
        Try
            If vwSelected.Count.Equals(0) Or vwSelected.Count < e.ItemIndex Then Exit Sub
            Dim dv As DataRowView = vwSelected(e.ItemIndex)
            Dim lvitm As New ListViewItem(dv(0).ToString)
            lvitm.SubItems.Add("")
            e.Item = lvitm
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
