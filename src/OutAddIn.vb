Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Imports RestrictionKind = Redemption.RestrictionKind
Imports PropsRelop = Redemption.PropsRelop

Namespace CrmSynchAddIn
    Partial Friend Class OutAddIn

        Private ClassName As String = "OutAddIn."
        Private mLog As New Logger

        ' additional handlers
        Private mcbbMain As Microsoft.Office.Core.CommandBarPopup
        Private WithEvents mcbbConfig As Microsoft.Office.Core.CommandBarButton
        Private WithEvents mcbbAbout As Microsoft.Office.Core.CommandBarButton
        Private WithEvents mcbbSynch As Microsoft.Office.Core.CommandBarButton
        Private WithEvents mcbbLogin As Microsoft.Office.Core.CommandBarButton
        Private WithEvents mcbbSupport As Microsoft.Office.Core.CommandBarButton        'tech support button
        Private WithEvents mcbbViewLog As Microsoft.Office.Core.CommandBarButton        'view log button

        Private molExplorer As Outlook.Explorer
        Private WithEvents mcolDeletedItems As Outlook.Items

        Private mobjUtils As Redemption.MAPIUtils
        Private mobjRDOSession As Redemption.RDOSession

        Private mtmrMain As System.Timers.Timer                     'timer for scheduling
        Private mclsSynchAction As SynchAction                      'synch action class: update/clear categories, retrieve deleted items...
        Private mthrdSynchAction As System.Threading.Thread         'thread for synch operations
        Private mfrmWait As frmWait                                 'wait form
        Private mblnUserCancelled As Boolean                        'true if user cancelled synch
        Private mblnInitCancelled As Boolean                        'user cancelled Initialization
        Private mblnInit As Boolean = False
        Private mblnConnected As Boolean = False
        Private mdatLastUpdateContacts As Date
        Private mdatLastUpdateCalendar As Date
        Private mstrDeleteXMLPath As String                         'path to file to hold cache of deleted item IDs
        ''' <summary>
        ''' Set through TransferConfig.
        ''' </summary>
        Private mblnTransferConfig As Boolean                       'used to prevent unnecessary encrypt/decrypt
        Private mstrProfileQ As String = ""
        ''' <summary>
        ''' Set once MergeQueues has folded the profile queue into the disk cache.
        ''' </summary>
        Private mblnMerged As Boolean                               'has this isntance merged the cache from the profile?
        Private mintOLVersion As Integer                            'outlook version: 2000,2003,2007,2010

        ''' <summary>
        ''' Captured from the Outlook thread by InitSyncContext. Nothing until then.
        ''' </summary>
        Private mobjContext As Threading.SynchronizationContext = Nothing     'context for synchonizing events
        ''' <summary>
        ''' True only while RunSynch is running on the main thread. TimerFired checks it to avoid
        ''' overlapping runs.
        ''' </summary>
        Private mblnSyncActive As Boolean

        Private Sub AddExplorerCBButtons()
            Dim cbStandard As CommandBar
            Dim cbbFind As Microsoft.Office.Core.CommandBarButton = Nothing
            Dim strSource As String = ClassName & "AddExplorerCBButtons"

            Try
                Dim cbs As CommandBars = molExplorer.CommandBars
                'get the standard toolbar
                Try
                    cbStandard = cbs.Item("Standard")
                Catch exStd As Exception
                    mLog.Error(strSource, "error retrieving cbStandard: " & exStd.ToString)
                    ' Without the Standard toolbar there is nowhere to attach the menu, so no
                    ' buttons are created at all.
                    Exit Sub
                End Try

                If Not cbStandard Is Nothing Then
                    'find the 'Find a Contact' icon
                    Try
                        'FaceID = object in outlook
                        '5592 = object
                        cbbFind = cbStandard.FindControl(, 5592, , , True)
                    Catch ex1 As Exception
                        mLog.Error(strSource, "get cbbFind exception: " & ex1.ToString)
                    End Try

                    'create the CRM.Main popup
                    'Search criteria for FindControl are:
                    '      ID, Tag, Visible
                    mcbbMain = cbStandard.FindControl(, , "CRM.Main", , True)

                    If mcbbMain Is Nothing Then
                        'creating
                        mLog.Verbose(strSource, "creating CRM.Main button on Explorer command bar")
                        If Not cbbFind Is Nothing Then
                            ' The popup goes just before the Find control when that control
                            ' exists; otherwise it is appended to the end of the Standard toolbar.
                            mcbbMain = cbStandard.Controls.Add(MsoControlType.msoControlPopup, , , cbbFind.Index, True)
                        Else
                            mcbbMain = cbStandard.Controls.Add(MsoControlType.msoControlPopup, , , , True)
                        End If

                        With mcbbMain
                            .Caption = My.Resources.cbb_main
                            .TooltipText = My.Resources.cbb_main_tip

                            .BeginGroup = True
                            .Parameter = "CRM.Main"
                            .Tag = "CRM.Main"
                            .Visible = True
                        End With
                    End If

                    'Synch button
                    mLog.Verbose(strSource, "adding Synch button to CRM.Main popup")
                    AddCBB(mcbbMain.CommandBar, mcbbSynch, My.Resources.cbb_synch, "", 1977, "CRM.Synch", "CRM.Synch", 0, False)

                    'view log button
                    mLog.Verbose(strSource, "adding Log button to CRM.Main popup")
                    AddCBB(mcbbMain.CommandBar, mcbbViewLog, My.Resources.cbb_log, "", 0, "CRM.Log", "CRM.Log", 0, True)

                    'config button
                    mLog.Verbose(strSource, "adding Configuration button to CRM.Main popup")
                    AddCBB(mcbbMain.CommandBar, mcbbConfig, My.Resources.cbb_config, "", 2502, "CRM.Config", "CRM.Config", 0, False)

                    'tech support button
                    mLog.Verbose(strSource, "adding Tech Support button to CRM.Main popup")
                    AddCBB(mcbbMain.CommandBar, mcbbSupport, My.Resources.cbb_tech_support, "", 325, "CRM.Support", "CRM.Support", 0, True)

                    'about button
                    mLog.Verbose(strSource, "adding About button to CRM.Main popup")
                    AddCBB(mcbbMain.CommandBar, mcbbAbout, My.Resources.cbb_about, "", 0, "CRM.About", "CRM.About", 0, False)
                End If
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' The button is passed ByRef so the caller's WithEvents field is assigned on return, which
        ''' hooks up its Click handler. FindControl by tag reuses an existing button, so repeated
        ''' calls never add duplicates. Caption, face and the other settings are applied only when
        ''' the button is first created.
        ''' </summary>
        Private Sub AddCBB(ByRef cbTarget As Microsoft.Office.Core.CommandBar, ByRef cbb As CommandBarButton, _
                        ByVal strCaption As String, ByVal strTip As String, ByVal intFaceID As Integer, _
                        ByVal strTag As String, ByVal strParameter As String, Optional ByVal intBefore As Integer = 0, _
                        Optional ByVal blnBeginGroup As Boolean = False)

            Dim strSource As String = ClassName & "AddCBB"

            Try
                'look for existing button
                cbb = cbTarget.FindControl(, , strTag, , True)

                If cbb Is Nothing Then
                    'create
                    If intBefore > 0 Then
                        ' The final True makes the control temporary, so Office drops it when
                        ' Outlook closes. CleanUpExplCBB still deletes it explicitly.
                        cbb = cbTarget.Controls.Add(MsoControlType.msoControlButton, , , intBefore, True)
                    Else
                        cbb = cbTarget.Controls.Add(MsoControlType.msoControlButton, , , , True)
                    End If

                    'config the button
                    With cbb
                        .BeginGroup = blnBeginGroup

                        .Caption = strCaption
                        .DescriptionText = strTip
                        .FaceId = intFaceID
                        .Parameter = strParameter
                        .Style = MsoButtonStyle.msoButtonIconAndCaption
                        .Tag = strTag
                        .TooltipText = strTip
                        .Visible = True
                    End With
                End If
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub InitWaitForm()
            Dim strSource As String = ClassName & "InitWaitForm"

            mLog.Info(strSource, "initializing")
            ' Reset the cancel flag for the new run and close any previous form, so only one wait
            ' form with one Cancel handler exists.
            mblnUserCancelled = False
            CloseWaitForm()

            'config the wait form
            Try
                ' A new form is created each time; any old one was closed above.
                mfrmWait = New frmWait

                With mfrmWait
                    ' Unhooked again in CloseWaitForm.
                    AddHandler .btnCancel.Click, AddressOf UserCancel
                    ' The form is shown in its progress state.
                    .ShowProgress()
                End With
            Catch ex As Exception
                mLog.Error(strSource, "error: " & ex.ToString)
            End Try
        End Sub

        Friend Sub CloseWaitForm()
            Dim strSource As String = ClassName & "CloseWaitForm"

            Try
                If Not mfrmWait Is Nothing Then
                    'destroy
                    With mfrmWait
                        ' Unhook before Close so a late click cannot call UserCancel on a form
                        ' that is going away.
                        RemoveHandler .btnCancel.Click, AddressOf UserCancel
                        .Close()
                    End With

                    ' Dropped so the next ShowProgress creates a fresh form.
                    mfrmWait = Nothing
                End If
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Friend Sub UnInitHandler()
            Dim strSource As String = ClassName & "UnInitHandler"

            ' On Error Resume Next lets each teardown step run even when an earlier one fails, for
            ' example when the timer or the buttons were never created.
            On Error Resume Next

            ' Teardown runs only once; the flags below are cleared in every case.
            If Me.Initialized Then
                mblnInit = False

                ' Stop the timer and unhook TimerFired before anything else, so no new synch can
                ' be posted while objects are being released.
                mtmrMain.Stop()
                RemoveHandler mtmrMain.Elapsed, AddressOf Me.TimerFired
                mtmrMain.Dispose()
                mtmrMain = Nothing

                'profile message should be available offline
                mLog.Verbose(strSource, "saving login data")
                ' Credentials and the delete queue are written to the profile message while
                ' gobjOlSession is still set. GetProfileMessage needs the session, which is
                ' cleared further down.
                SetSynchProfile()

                'clean up the explorer buttons
                mLog.Verbose(strSource, "deleting Explorer buttons")
                CleanUpExplCBB()

                'clean up
                'release synchAction
                mLog.Verbose(strSource, "releasing SynchAction")
                ' The progress handler is cleared so the synch action stops calling ShowProgress
                ' on this instance.
                If Not mclsSynchAction Is Nothing Then
                    'remove progress message handler
                    mclsSynchAction.ClearProgressHandler()

                    ' Dropped after the handler is removed.
                    mclsSynchAction = Nothing
                End If

                'release progress form
                mLog.Verbose(strSource, "releasing frmWait")
                CloseWaitForm()

                'release background thread
                mLog.Verbose(strSource, "releasing background thread")
                ' The worker is not waited on; it is aborted if still running.
                If Not mthrdSynchAction Is Nothing Then
                    If mthrdSynchAction.IsAlive Then
                        ' The worker thread is aborted, not joined. Whatever it was writing at
                        ' that moment is cut off.
                        mthrdSynchAction.Abort()
                    End If

                    mthrdSynchAction = Nothing
                End If


                mLog.Verbose(strSource, "releasing MAPIUtils object")
                ' Cleanup is called before the reference is dropped.
                If Not mobjUtils Is Nothing Then
                    mobjUtils.Cleanup()
                    DisposeObject(mobjUtils)
                    mobjUtils = Nothing
                End If

                'release globals
                DisposeObject(mcolDeletedItems)
                mcolDeletedItems = Nothing
                molExplorer = Nothing
                gobjOlSession = Nothing

                ' Collect, wait for finalizers, then collect again. This releases COM wrappers
                ' whose finalizers free further wrappers, so Outlook is not held open by lingering
                ' references.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()

                mLog.Verbose(strSource, "exiting UninitHandler")
            End If

            ' Both flags end up False even when nothing was initialised.
            mblnInit = False
            mblnConnected = False
        End Sub

        Friend Sub ShowExplCBB(ByVal objFolder As Outlook.MAPIFolder)
            Dim strSource As String = ClassName & "ShowExplCBB"

            Try
                ' ShowExplCBB is called on the Outlook thread, so this is where the
                ' synchronization context gets captured for later posts from the timer and the
                ' worker.
                InitSyncContext()

                ' The menu is shown only for mail folders, and only while connected. Other folder
                ' types always hide it.
                If objFolder.DefaultItemType = Outlook.OlItemType.olMailItem Then
                    mcbbSynch.Visible = Me.Connected
                    mcbbMain.Visible = Me.Connected
                Else
                    mcbbSynch.Visible = False
                    mcbbMain.Visible = False
                End If

            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub CleanUpExplCBB()
            Dim strSource As String = ClassName & "CleanUpExplCBB"

            On Error Resume Next
            ' Each child button is deleted before the popup that contains it.
            mcbbSynch.Delete()
            ' Each field is set to Nothing after Delete, which also drops its WithEvents Click
            ' hook.
            mcbbSynch = Nothing
            mcbbViewLog.Delete()
            mcbbViewLog = Nothing
            mcbbConfig.Delete()
            mcbbConfig = Nothing
            mcbbSupport.Delete()
            mcbbSupport = Nothing
            mcbbAbout.Delete()
            mcbbAbout = Nothing

            ' The popup is deleted last.
            mcbbMain.Delete()
            mcbbMain = Nothing
        End Sub

        Friend ReadOnly Property Logger() As Logger
            Get
                Logger = mLog
            End Get
        End Property

        Friend ReadOnly Property MAPIUtils() As Redemption.MAPIUtils
            Get
                MAPIUtils = mobjUtils
            End Get
        End Property

        Friend ReadOnly Property RDOSession() As Redemption.RDOSession
            Get
                RDOSession = mobjRDOSession
            End Get
        End Property


        Friend ReadOnly Property Initialized() As Boolean
            Get
                Initialized = mblnInit
            End Get
        End Property

        Friend Property Connected() As Boolean
            Get
                Connected = mblnConnected
            End Get
            Set(ByVal Value As Boolean)
                ' Visibility is refreshed only when the state actually changes. This needs
                ' molExplorer to be set.
                If mblnConnected <> Value Then
                    'state change
                    mblnConnected = Value
                    ' Needs molExplorer; the button state follows the current folder.
                    ShowExplCBB(molExplorer.CurrentFolder)
                End If
            End Set
        End Property

        Friend ReadOnly Property UserCancelled() As Boolean
            Get
                UserCancelled = mblnUserCancelled
            End Get
        End Property

        Friend ReadOnly Property InitCancelled() As Boolean
            Get
                InitCancelled = mblnInitCancelled
            End Get
        End Property

        Friend WriteOnly Property TransferConfig() As Boolean
            Set(ByVal Value As Boolean)
                mblnTransferConfig = Value
            End Set
        End Property

        Private Sub mcolDeletedItems_ItemAdd(ByVal Item As Object) Handles mcolDeletedItems.ItemAdd
            Dim strSource As String = ClassName & "DeletedItems_Add"

            ' Only contacts and appointments are handled. Any other item moved to Deleted Items is
            ' ignored.
            Try
                Select Case TypeName(Item)
                    Case "ContactItem"
                        Dim objContact As Outlook.ContactItem
                        objContact = CType(Item, Outlook.ContactItem)

                        Dim lngContactID As Integer = 0
                        Try
                            Dim ctct As New OutContact
                            lngContactID = ctct.GetContactID(objContact)
                            ctct = Nothing               'DO NOT change to .Clear
                            ' Only contacts that already have a server ID are queued. A contact
                            ' that was never synched has nothing to delete on the server.
                            If lngContactID <> 0 Then
                                'we already did the synch for this contact;
                                'add to our delete cache
                                AddToDeleteCache(lngContactID.ToString, "Contact")
                            End If
                        Catch
                        End Try

                    Case "AppointmentItem"

                        Dim objAppt As Outlook.AppointmentItem
                        objAppt = CType(Item, Outlook.AppointmentItem)

                        Dim lngCallbackID As Integer = 0
                        ' Errors while reading the ID are swallowed, so a failed lookup never
                        ' interrupts Outlook's delete.
                        Try
                            Dim evt As New OutEvent
                            lngCallbackID = evt.GetCallBackID(objAppt)
                            evt = Nothing               'DO NOT change to .Clear
                            If Len(lngCallbackID) Then
                                'we already did the synch for this appt;
                                'add to our delete cache
                                AddToDeleteCache(lngCallbackID.ToString, "Appointment")
                            End If
                        Catch
                        End Try
                End Select
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub ShowProgress(ByVal msg As Object)
            Dim strSource As String = ClassName & "ShowProgress"

            ' Once the user has cancelled, progress messages are ignored.
            If Me.UserCancelled Then
                Exit Sub
            End If

            'if not STA thread, marshall to main thread

            If Not Thread.CurrentThread.GetApartmentState().Equals(ApartmentState.STA) Then
                If Not mobjContext Is Nothing Then
                    Dim cbo As New SendOrPostCallback(AddressOf Me.ShowProgress)

                    ' Post does not wait for the message to be shown.
                    mobjContext.Post(cbo, msg)    'async i.e. don't wait to return
                End If
            Else

                Try
                    'we're on same thread.
                    'lazy instantiation
                    If mfrmWait Is Nothing Then
                        InitWaitForm()
                    End If

                    'set label and show
                    With mfrmWait
                        ' The literal "hide" is a command, not a label. It hides the form and
                        ' leaves it alive for the next message.
                        If msg.ToString.Equals("hide") Then
                            .Hide()
                        Else
                            .lblProgress.Text = msg.ToString
                            .WindowState = FormWindowState.Normal
                            ' Kept on top so it stays visible over Outlook's main window.
                            .TopMost = True
                            .Show()
                            ' Forces a repaint while the caller keeps the UI thread busy.
                            .Refresh()        'try to force a repaint
                        End If
                    End With
                Catch ex As Exception
                    mLog.Error(strSource, ex.ToString)
                End Try
            End If
        End Sub

        Private Sub UserCancel(ByVal sender As Object, ByVal e As EventArgs)
            Dim strSource As String = ClassName & "UserCancel"

            'set flag and cancel thread
            Try
                ' This must run before mblnUserCancelled is set. ShowProgress returns at once when
                ' the flag is True, so the "cancelling" text would never appear.
                ShowProgress(My.Resources.cancelling)
                mblnUserCancelled = True
                ' AbortRequest only asks the synch action to stop. The form is closed straight
                ' after, without waiting for the worker to finish.
                mclsSynchAction.AbortRequest()
                ' The form goes away straight away, not after the worker stops.
                CloseWaitForm()
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Friend Function GetAssemblyVersion() As String
            GetAssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        End Function

        ''' <summary>
        ''' Derives a 16-byte key from the Inbox EntryID. Leading "00" pairs are stripped while more
        ''' than 32 hex characters remain, then the first 32 characters are read as 16 hex bytes.
        ''' Example: a 36-character ID starting "0000" loses 4 characters and the leftmost 32 of the
        ''' rest are used. The key depends on the store, so credentials saved under another store or
        ''' profile will not decrypt with it. An ID with fewer than 32 hex characters makes CByte
        ''' throw.
        ''' </summary>
        Function GetLocalKey() As Byte()
            Dim bytKeyA(15) As Byte
            Dim bytKey As Byte()

            Dim strSource As String = ClassName & "GetLocalKey"
            Dim intIndex As Integer
            Dim strEID As String = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).EntryID

            'trim the front off the EID
            'address type appears 3 more times after the 
            'provider UID
            '       43 FF 855B4A7BA1B5A518EE101AA46400AA0038FC17
            '       00 00000000
            '       00 00000000
            '       00 00000000
            'length of the header is 24 + (4 * n) chars, where n = number of
            'appearances of the PUID
            '
            'result is 32 chars long
            While Len(strEID) > 32
                If Left(strEID, 2) = "00" Then
                    strEID = Mid(strEID, 3)
                Else
                    Exit While
                End If
            End While

            strEID = Left(strEID, 32)

            For intIndex = 0 To 15
                bytKeyA(intIndex) = CByte("&H" & Mid(strEID, (intIndex * 2) + 1, 2))
            Next

            bytKey = bytKeyA
            GetLocalKey = bytKey
        End Function

        ''' <summary>
        ''' Mirror of GetLocalKey, working from the other end. Trailing "00" pairs are stripped
        ''' while more than 32 characters remain, then the rightmost 32 hex characters give the 16
        ''' IV bytes. Key and IV are therefore taken from opposite ends of the same EntryID.
        ''' </summary>
        Function GetLocalIV() As Byte()
            Dim bytIVA(15) As Byte
            Dim bytIV() As Byte

            Dim strSource As String = ClassName & "GetLocalIV"
            Dim intIndex As Integer
            Dim strEID As String = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).EntryID

            'trim the end off the EID (if it is longer than 32 chars)
            'address type appears 3 more times after the 
            'provider UID
            '       43 FF 855B4A7BA1B5A518EE101AA46400AA0038FC17
            '       00 00000000
            '       00 00000000
            '       00 00000000
            'length of the header is 24 + (4 * n) chars, where n = number of
            'appearances of the PUID
            '
            'result is 32 chars long
            While Len(strEID) > 32
                If Right(strEID, 2) = "00" Then
                    strEID = Left(strEID, Len(strEID) - 2)
                Else
                    Exit While
                End If
            End While

            strEID = Right(strEID, 32)

            For intIndex = 0 To 15
                bytIVA(intIndex) = CByte("&H" & Mid(strEID, (intIndex * 2) + 1, 2))
            Next

            bytIV = bytIVA
            GetLocalIV = bytIV
        End Function

        ''' <summary>
        ''' Only String, Date and Integer columns are part of the hash. Values of any other type are
        ''' skipped, so changes to them leave the hash unchanged. String.GetHashCode is only
        ''' comparable within one runtime, so a stored hash may differ under another .NET build. An
        ''' exception gives a result of 0.
        ''' </summary>
        Private Function GetItemHash(ByVal row As Array) As Integer
            Dim strSource As String = ClassName & "GetContactHash"
            Dim intCol As Integer
            Dim strValues As StringBuilder

            Try
                'build a string, extract string representations for
                'each element in the array (contact), compute and store 
                'its hash value
                strValues = New StringBuilder

                ' The hash is of the concatenated text with no separators, so different splits of
                ' the same text give the same hash.
                If row.Length > 0 Then
                    For intCol = 0 To UBound(row)
                        Select Case TypeName(row.GetValue(intCol))
                            Case "String"
                                strValues.Append(CType(row.GetValue(intCol), String))
                            Case "Date"
                                strValues.Append(CType(row.GetValue(intCol), Date).ToString)
                            Case "Integer"
                                strValues.Append(CType(row.GetValue(intCol), Integer).ToString)
                        End Select
                    Next intCol
                End If

                'get the hash of the contact string
                GetItemHash = strValues.ToString.GetHashCode

            Catch
            End Try
        End Function

        Friend Sub ShowTechSupport()

            Dim strSource As String = ClassName & "ShowTechSupport"
            Dim mailMsg As Outlook.MailItem

            mailMsg = CType(gobjOlApp.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
            Dim sb As New StringBuilder
            Dim attributes() As AssemblyTitleAttribute = CType( _
                Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), False) _
                , AssemblyTitleAttribute())
            ' This needs an AssemblyTitle attribute on the assembly; without one, attributes(0)
            ' throws.
            Dim strTitle As String = attributes(0).Title

            With mailMsg
                .Subject = strTitle + " Technical Support Request"
                .To = "support@helpdesk.example"
                sb.Append(strTitle + " Version: " & GetAssemblyVersion() & ControlChars.CrLf)
                sb.Append("EndPointURL: " & mclsSynchAction.ServiceURL & ControlChars.CrLf)

                sb.Append(GetOutlookInfo() & ControlChars.CrLf)

                sb.Append("Description and Steps to Reproduce Problem: " & ControlChars.CrLf)
                .Body = sb.ToString

                ' Attach the log files (zipped) to the email
                Dim strZipPath As String = Path.GetTempPath() & "Logs.zip"
                Dim zipper As New ZipLib
                'NOTE: this will trap the condition where the dir does not exist
                zipper.ZipDirectory(gstrLogPath, strZipPath, 9, True)
                zipper = Nothing
                ' Without a zip the mail is sent without logs.
                If File.Exists(strZipPath) Then
                    .Attachments.Add(strZipPath)
                    ' Attachments.Add copies the file into the mail item, so the temporary zip can
                    ' be deleted straight away.
                    File.Delete(strZipPath)
                End If

                ' The mail is displayed, not sent, so the user fills in the description and sends
                ' it.
                .Display()
            End With

        End Sub

        Private Sub GetSynchProfile(ByVal blnReadConfig As Boolean)
            Dim strSource As String = ClassName & "GetSynchProfile"
            Dim msgFromProfile As Redemption.MessageItem

            mLog.Verbose(strSource, "")
            Try
                msgFromProfile = GetProfileMessage()

                If Not msgFromProfile Is Nothing Then
                    Dim bytEncUN() As Byte
                    Dim bytEncPW() As Byte
                    Dim intUNID, intPWID, _
                        intQID, intLastSynchID, intAutoInterval, intAutoSynchID, _
                        intConfigID, intCntCreateID, intCallRecurID As Integer

                    mLog.Verbose(strSource, "retrieved profile message")
                    With msgFromProfile

                        'get property IDs

                        'LogOnUN, property ID = 1111
                        intUNID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1111) Or PROP_TYPE.PT_BINARY

                        'LogOnPW, property ID = 1112
                        intPWID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1112) Or PROP_TYPE.PT_BINARY

                        'Q string , property ID = 1120
                        intQID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1120) Or PROP_TYPE.PT_STRING8

                        'read the config settings
                        Dim encCrypter As RijndaelManaged_Encryption.Encrypter = Nothing
                        ' If the encrypter cannot be created, return before reading anything. The
                        ' current credentials and settings stay unchanged.
                        Try
                            encCrypter = New RijndaelManaged_Encryption.Encrypter
                        Catch ex As Exception
                            mLog.Info(strSource, "error retrieving encrypter: " & ex.Message)
                            Exit Sub
                        End Try

                        'retrieve and decrypt user name
                        mLog.Verbose(strSource, "retrieved encrypter")
                        ' An empty or missing property leaves gstrUserName as it was. CheckLogin
                        ' will then prompt the user for it.
                        bytEncUN = GetBinaryProp(.Fields(intUNID))
                        If bytEncUN Is Nothing OrElse bytEncUN.Length = 0 Then
                            mLog.Verbose(strSource, "no value for email")
                        Else
                            mLog.Verbose(strSource, String.Format("email prop = {0} bytes", bytEncUN.Length.ToString))
                            ' Must be decrypted with the same key and IV that SetSynchProfile
                            ' used.
                            gstrUserName = encCrypter.DecryptB(bytEncUN, gbytKey, gbytIV)
                        End If

                        'retrieve and decrypt pwd
                        bytEncPW = GetBinaryProp(.Fields(intPWID))
                        If bytEncPW Is Nothing OrElse bytEncPW.Length = 0 Then
                            mLog.Verbose(strSource, "no value for pwd")
                        Else
                            mLog.Verbose(strSource, String.Format("pwd prop = {0} bytes", bytEncPW.Length.ToString))
                            ' The password is decrypted the same way as the user name.
                            gstrPassword = encCrypter.DecryptB(bytEncPW, gbytKey, gbytIV)
                        End If

                        'retrieve Q string from profile message
                        'accomodate the posibilty that the prop may not be in the msg
                        Try
                            mstrProfileQ = .Fields(intQID)
                        Catch
                        End Try
                    End With 'msgprofile

                    'read config from server; accomodate situation where user's 
                    'config props exist in profile message, but not on server

                    If blnReadConfig Then
                        Dim intAutoID, _
                            intLastSynchDateID As Integer

                        mLog.Verbose(strSource, "attempting to read config")
                        With msgFromProfile

                            'Boolean: ContactSynch
                            intConfigID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1122) Or PROP_TYPE.PT_BOOLEAN

                            'Boolean: ContactCreate
                            intCntCreateID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1125) Or PROP_TYPE.PT_BOOLEAN

                            'Boolean: CallbackSynch
                            intAutoID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1123) Or PROP_TYPE.PT_BOOLEAN

                            'Boolean: CallbackRecur 
                            intCallRecurID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1126) Or PROP_TYPE.PT_BOOLEAN

                            'Boolean: AutoSynch
                            intAutoSynchID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1121) Or PROP_TYPE.PT_BOOLEAN

                            'Integer: AutoSynchInterval
                            intAutoInterval = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1124) Or PROP_TYPE.PT_I2

                            'Date: NextScheduledSync
                            intLastSynchDateID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1113) Or PROP_TYPE.PT_SYSTIME

                            'ContactSync 
                            gblnContactSynch = CBool(.Fields(intConfigID))

                            'ContactCreate
                            gblnContactCreate = CBool(.Fields(intCntCreateID))

                            'CallbackSynch 
                            gblnCalendarSynch = CBool(.Fields(intAutoID))

                            'CallbackRecur
                            gblnCalendarRecur = CBool(.Fields(intCallRecurID))

                            'AutoSynch
                            gblnAutoSynch = CBool(.Fields(intAutoSynchID))

                            ' The interval and next-synch date are only read when AutoSynch is on.
                            ' SaveConfigSettings likewise only writes the interval in that case.
                            If gblnAutoSynch Then
                                'AutoSynchInterval
                                gintAutoSynchInterval = CInt(.Fields(intAutoInterval))
                                'NextScheduledSync
                                'property may legitimately not be in msg yet
                                'see SetNextSynch
                                If .Fields(intLastSynchDateID) Is Nothing Then
                                    ' The property is missing until the first SetNextSynch.
                                    gdatNextSync = Nothing
                                Else
                                    ' Stored as UTC by SetNextSynch.
                                    gdatNextSync = CDate(.Fields(intLastSynchDateID))
                                    gdatNextSync = gdatNextSync.ToLocalTime
                                End If
                            End If
                        End With 'profile msg
                    End If  'blnReadConfig

                    ' Only the lengths of the credentials are logged, never the values themselves.
                    mLog.Verbose(strSource, "successfully retrieved profile data" & vbCrLf & _
                                            "Len(0) = " & Len(gstrUserName) & "; " & "Len(1) = " & Len(gstrPassword) & "; " & _
                                            "ContactSynch = " & gblnContactSynch.ToString & "; " & _
                                            "ContactCreate = " & gblnContactCreate.ToString & "; " & _
                                            "CalendarSynch = " & gblnCalendarSynch.ToString & "; " & _
                                            "CalendarRecur = " & gblnCalendarRecur.ToString & "; " & _
                                            "AutoSynch = " & gblnAutoSynch.ToString & "; " & _
                                            "Interval = " & gintAutoSynchInterval.ToString & "; " & _
                                            "NextScheduledSync = " & gdatNextSync.ToString)
                Else
                    mLog.Info(strSource, "failed to get profile message")
                End If   'have profile msg
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Sub SetSynchProfile()
            Dim strSource As String = ClassName & "SetSynchProfile"
            Dim msgFromProfile As Redemption.MessageItem
            mLog.Verbose(strSource, "")

            Try
                msgFromProfile = GetProfileMessage()

                If Not msgFromProfile Is Nothing Then
                    Dim intUNID, intEnLogOn, intPWID, intQID As Integer
                    Dim encCrypter As RijndaelManaged_Encryption.Encrypter

                    With msgFromProfile

                        'get property IDs

                        'LogOnUN, property ID = 1111
                        intUNID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1111) Or PROP_TYPE.PT_BINARY

                        'LogOnPW, property ID = 1112
                        intPWID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1112) Or PROP_TYPE.PT_BINARY

                        'Q string , property ID = 1120
                        intQID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1120) Or PROP_TYPE.PT_STRING8

                        encCrypter = New RijndaelManaged_Encryption.Encrypter

                        ' Encrypted with the store-derived key and IV from GetLocalKey and
                        ' GetLocalIV.
                        .Fields(intUNID) = encCrypter.EncryptB(gstrUserName, gbytKey, gbytIV)
                        .Fields(intPWID) = encCrypter.EncryptB(gstrPassword, gbytKey, gbytIV)

                        ' The disk delete queue is copied into the profile message as well, so it
                        ' can be restored by MergeQueues if the local file is lost. A file that
                        ' fails to load is deleted so later saves are not blocked. When that
                        ' happens, the profile keeps whatever queue it held before.
                        If IO.File.Exists(mstrDeleteXMLPath) Then
                            Dim xmlQ As New Xml.XmlDocument
                            Dim blnDelete As Boolean
                            xmlQ.XmlResolver = Nothing
                            'load the xml into string
                            blnDelete = False
                            Try
                                xmlQ.Load(mstrDeleteXMLPath)
                                .Fields(intQID) = xmlQ.OuterXml
                            Catch ex As Exception
                                mLog.Warning(strSource, "error saving DeleteXML: " & ex.Message)
                                blnDelete = True        'if it doesn't load, delete it
                            End Try

                            If blnDelete Then
                                IO.File.Delete(mstrDeleteXMLPath)
                            End If
                        End If

                        ' Nothing is written to the message until Save is called.
                        .Save()

                    End With 'MsgFromProfile

                    mLog.Verbose(strSource, "successfully wrote data to profile message" & vbCrLf & _
                                            "Len(0) = " & Len(gstrUserName) & "; " & "Len(1) = " & Len(gstrPassword))
                End If  'If Not msgFromProfile Is Nothing
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub SaveConfigSettings()
            Dim strSource As String = ClassName & "SaveConfigSettings"
            Dim msgFromProfile As Redemption.MessageItem

            mLog.Verbose(strSource, "")

            Try
                msgFromProfile = GetProfileMessage()

                If Not msgFromProfile Is Nothing Then
                    Dim intConfigID, intCntCreateID, intAutoID, intAutoSynchID, intAutoInterval, intCallRecurID As Integer

                    With msgFromProfile

                        'Boolean: ContactSynch
                        intConfigID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1122) Or PROP_TYPE.PT_BOOLEAN

                        'Boolean: CallbackSynch
                        intAutoID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1123) Or PROP_TYPE.PT_BOOLEAN

                        'Boolean: AutoSynch
                        intAutoSynchID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1121) Or PROP_TYPE.PT_BOOLEAN

                        'Integer: AutoSynchInterval
                        intAutoInterval = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1124) Or PROP_TYPE.PT_I2

                        'Boolean: ContactCreate
                        intCntCreateID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1125) Or PROP_TYPE.PT_BOOLEAN

                        'Boolean: CallbackRecur
                        intCallRecurID = .GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 1126) Or PROP_TYPE.PT_BOOLEAN

                        'update values
                        .Fields(intConfigID) = gblnContactSynch
                        .Fields(intCntCreateID) = gblnContactCreate
                        .Fields(intAutoID) = gblnCalendarSynch
                        .Fields(intCallRecurID) = gblnCalendarRecur
                        .Fields(intAutoSynchID) = gblnAutoSynch

                        ' The interval is left unchanged in the message when AutoSynch is off,
                        ' which keeps the last saved choice.
                        If gblnAutoSynch Then   'also save interval
                            .Fields(intAutoInterval) = gintAutoSynchInterval
                        End If

                        ' The settings are written to the message only when Save is called.
                        .Save()
                    End With

                    mLog.Verbose(strSource, "successfully saved config settings to profile message" & vbCrLf & _
                                         "ContactSynch = " & gblnContactSynch.ToString & "; " & _
                                         "ContactCreate = " & gblnContactCreate.ToString & "; " & _
                                         "CalendarSynch = " & gblnCalendarSynch.ToString & "; " & _
                                         "CalendarRecur = " & gblnCalendarRecur.ToString & "; " & _
                                         "AutoSynch = " & gblnAutoSynch)

                End If  'profile message
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' The profile message is the hidden Inbox item with subject "CRM Tools". It is created
        ''' empty if it does not exist. The function returns Nothing on any failure, so every caller
        ''' has to check for that.
        ''' </summary>
        Private Function GetProfileMessage() As Redemption.MessageItem
            Dim fldInbox As Outlook.MAPIFolder = Nothing
            Dim objNewItem As Redemption.MessageItem
            Dim fldMapi As Redemption.MAPIFolder = Nothing
            Dim rsiHidden As Redemption.SafeItems = Nothing

            Dim strSource As String = ClassName & "GetProfileMessage"
            objNewItem = Nothing

            'use Redemption to access DASL and GetIDsByName  
            'perform direct modifications

            Try
                ' A failure leaves fldInbox as Nothing, and the function returns Nothing.
                fldInbox = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            Catch ex As Exception
                mLog.Error(strSource, "error retrieving Inbox: " & ex.ToString)
            End Try

            If Not fldInbox Is Nothing Then
                'aquire folder
                Try
                    fldMapi = RedemptionLoader.new_MAPIFolder()
                Catch ex As Exception
                    mLog.Error(strSource, "error instantiating MAPIFolder object:" & ex.ToString)
                End Try

                If Not fldMapi Is Nothing Then
                    With fldMapi
                        .Item = fldInbox

                        Try
                            ' Hidden items live in the folder's associated contents, not its
                            ' normal items.
                            rsiHidden = .HiddenItems
                        Catch ex As Exception
                            mLog.Error(strSource, "error retrieving HiddenItems collection: " & ex.ToString)
                        End Try
                    End With

                    ' Without hidden items, no lookup or create is tried.
                    If Not rsiHidden Is Nothing Then

                        With rsiHidden
                            'search for subject match
                            objNewItem = .Item("CRM Tools")

                            If objNewItem Is Nothing Then
                                'create
                                mLog.Error(strSource, "no existing hidden message; creating new one")

                                Try
                                    ' The new message gets subject "CRM Tools" so the lookup above
                                    ' finds it next time.
                                    objNewItem = .Add("IPM.Note")

                                    With objNewItem
                                        .Subject = "CRM Tools"
                                        .Save()
                                    End With
                                Catch ex As Exception
                                    mLog.Error(strSource, "error creating new profile message: " & ex.ToString)
                                End Try
                            End If
                        End With

                        ' Every caller treats Nothing as "no profile available".
                        If objNewItem Is Nothing Then
                            mLog.Warning(strSource, "unable to find or create profile message")
                        End If
                    End If
                End If
            End If

            ' Nothing when the Inbox, the folder or the hidden items could not be reached.
            GetProfileMessage = objNewItem
        End Function


        Friend Sub ShowConfig()

            Dim strSource As String = ClassName & "ShowConfig"
            Dim regKey As Microsoft.Win32.RegistryKey

            'configure the dialog and run
            Try
                Dim frm As New frmConfig

                frm.chkAuto.Checked = gblnAutoSynch
                ' The interval is used directly as the combo index, so it must be between 0 and
                ' the number of items minus 1.
                frm.cboInterval.SelectedIndex = gintAutoSynchInterval
                frm.chkCalendar.Checked = gblnCalendarSynch
                frm.chkContacts.Checked = gblnContactSynch

                If gblnContactCreate Then
                    frm.cboContactSync.SelectedIndex = 1
                Else
                    frm.cboContactSync.SelectedIndex = 0
                End If

                frm.chkRecur.Checked = gblnCalendarRecur

                'set log level checkbox
                Select Case glogLevel
                    Case EventLogEntryType.Error, EventLogEntryType.Warning
                        frm.radMin.Checked = True
                    Case EventLogEntryType.SuccessAudit
                        frm.radMax.Checked = True
                    Case Else
                        frm.radNormal.Checked = True
                End Select

                'show
                frm.ShowDialog()

                ' Cancel leaves every setting unchanged.
                If frm.DialogResult = DialogResult.OK Then
                    'save changes
                    'update automatic synch timer
                    If Not gblnAutoSynch And frm.chkAuto.Checked Then
                        mtmrMain.Start()
                    ElseIf gblnAutoSynch And Not frm.chkAuto.Checked Then
                        mtmrMain.Stop()
                    End If

                    ' The timer has already been started or stopped to match this value.
                    gblnAutoSynch = frm.chkAuto.Checked

                    ' Changing the interval re-anchors the schedule. First step back one old
                    ' interval from the pending synch to get the base time, then step forward one
                    ' new interval. Example: daily with next synch tomorrow 10:00 gives a base of
                    ' today 10:00. Switching to hourly then makes it today 11:00, or Now plus 1
                    ' hour if 11:00 has already passed.
                    If gintAutoSynchInterval <> frm.cboInterval.SelectedIndex Then
                        'set the next synch to n intervals from initial scheduled synch time
                        Dim datBaseTarget As Date

                        ' No schedule yet (Date.MinValue), so the new interval counts from now.
                        If gdatNextSync = Nothing Then
                            datBaseTarget = Now
                        Else
                            'set the next synch to n intervals from initial scheduled synch
                            Select Case gintAutoSynchInterval
                                Case 0  'Hourly
                                    datBaseTarget = gdatNextSync.AddHours(-1)

                                Case 1  'Daily
                                    datBaseTarget = gdatNextSync.AddDays(-1)

                                Case 2  'weekly
                                    datBaseTarget = gdatNextSync.AddDays(-7)

                                Case 3  'monthly
                                    datBaseTarget = gdatNextSync.AddMonths(-1)
                            End Select
                        End If

                        ' The new schedule is always at least one new interval after Now.
                        Select Case frm.cboInterval.SelectedIndex
                            Case 0  'Hourly
                                gdatNextSync = datBaseTarget.AddHours(1)
                                ' A base time in the past is replaced by one hour from now.
                                If gdatNextSync.CompareTo(Now) <= 0 Then
                                    'this date is in the past, base it on now
                                    gdatNextSync = Now.AddHours(1)
                                End If

                            Case 1  'Daily
                                gdatNextSync = datBaseTarget.AddDays(1)
                                ' A base time in the past is replaced by one day from now.
                                If gdatNextSync.CompareTo(Now) <= 0 Then
                                    'this date is in the past, base it on now
                                    gdatNextSync = Now.AddDays(1)
                                End If

                            Case 2  'weekly
                                gdatNextSync = datBaseTarget.AddDays(7)
                                ' A base time in the past is replaced by one week from now.
                                If gdatNextSync.CompareTo(Now) <= 0 Then
                                    'this date is in the past, base it on now
                                    gdatNextSync = Now.AddDays(7)
                                End If

                            Case 3 'monthly
                                gdatNextSync = datBaseTarget.AddMonths(1)
                                ' A base time in the past is replaced by one month from now.
                                If gdatNextSync.CompareTo(Now) <= 0 Then
                                    'this date is in the past, base it on now
                                    gdatNextSync = Now.AddMonths(1)
                                End If
                        End Select

                        ' The new schedule is written to the profile straight away, so it survives
                        ' a restart even if no synch runs first.
                        SetNextSynch(gdatNextSync)

                    End If

                    ' The new interval is stored only after the schedule has been recomputed from
                    ' the old one.
                    gintAutoSynchInterval = frm.cboInterval.SelectedIndex
                    gblnCalendarSynch = frm.chkCalendar.Checked
                    gblnCalendarRecur = frm.chkRecur.Checked

                    gblnContactSynch = frm.chkContacts.Checked
                    ' Combo index 1 means "create contacts". This mirrors how the combo is filled
                    ' from gblnContactCreate when the dialog opens.
                    gblnContactCreate = frm.cboContactSync.SelectedIndex = 1

                    'logging; the simple radio buttons Checked
                    'property will be false for all when
                    'initialized (i.e. if the user does not make a selection
                    'from the config dialog)
                    If frm.radMax.Checked Then
                        ' SuccessAudit stands for the most detailed logging.
                        glogLevel = EventLogEntryType.SuccessAudit
                    ElseIf frm.radMin.Checked Then
                        ' Warning stands for minimum logging.
                        glogLevel = EventLogEntryType.Warning
                    Else
                        ' Information is the default when no radio button is checked.
                        glogLevel = EventLogEntryType.Information
                    End If

                    'save logLevel to the registry
                    regKey = Registry.CurrentUser.CreateSubKey("Software\CRMtool\Outlook")
                    ' LogLevel is stored in HKCU as the integer value of the EventLogEntryType.
                    ' Whatever reads it back must use the same mapping: Warning means minimum,
                    ' Information means normal, SuccessAudit means maximum.
                    With regKey
                        .SetValue("LogLevel", CInt(glogLevel))
                        .Close()

                        ' A resynch is skipped when the account changes, because ResetAccount
                        ' below clears the same anchors and also the item IDs.
                        If frm.chkResync.Checked And Not frm.ChangeAcct Then
                            ResetAnchors()
                        End If
                        'save other config settings
                        SaveConfigSettings()

                        If frm.ChangeAcct Then
                            'disable queue/immediate synch
                            mclsSynchAction.ChangeUser()
                            ResetAccount()
                        End If
                    End With
                End If

                ' The dialog is closed on every path out of the Try, whether or not OK was
                ' pressed.
                frm.Close()
                frm = Nothing
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Friend Sub ShowAbout()
            'configure the dialog and run

            Dim frm As New frmAbout
            Dim ainfo As CAssemblyInfo

            With frm
                ' Outlook's own version string is shown.
                .lblOutlookVersion.Text = gobjOlApp.Version
                .lblVersion.Text = GetAssemblyVersion()
                ainfo = New CAssemblyInfo()
                .lblCopyright.Text = ainfo.Copyright
                .ShowDialog()
            End With

        End Sub

        Friend Sub ShowSynch()
            'does nothing if no folders are configured for synch or if
            'synch is already in progress

            'if EITHER Calendar or Contact Synch is chosen...
            If Not gblnCalendarSynch And Not gblnContactSynch Then
                ' Reached only when both folder types are off. A synch in progress is reported
                ' instead of being queued.
                ShowAlert("No folders are configured for synchronization.", MsgBoxStyle.Information)
            ElseIf mclsSynchAction.InProcess Then
                ShowAlert("A synch action is currently in process. Please try again later.", MsgBoxStyle.Information)
            Else
                ' The argument is unused; Nothing is passed from here as well as from the timer.
                RunSynch(Nothing)
            End If
        End Sub

        'show the notepad log file
        Friend Sub ShowLog()
            ' An absent file is reported as an empty log.
            If File.Exists(gstrHistoryLogPath) Then
                ' The history log is opened in Notepad, and only when the file exists.
                Shell("notepad.exe " & gstrHistoryLogPath, AppWinStyle.NormalFocus)
            Else
                ShowAlert("The log is empty", MsgBoxStyle.Information)
            End If
        End Sub


        Private Sub mcbbConfig_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles mcbbConfig.Click
            ShowConfig()
        End Sub

        Private Sub mcbbSynch_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles mcbbSynch.Click
            ShowSynch()
        End Sub

        'this is the event handler for both the button event and the timer event
        'it is called on the main thread
        'this is the callbcak for posted items
        Private Sub RunSynch(ByVal arg As Object)
            ' Runs on the Outlook thread, whether from a button click, a post from TimerFired, or
            ' a direct call when no context exists.
            Dim strSource As String = ClassName & "RunSynch"

            'check for login.   if the user 
            'does not supply credentials,
            'bail
            'mblnSyncActive is a somewhat redundant control, but allows
            'us to bypass everything at the main event level and move
            'on to setting next synch date before exiting the sub

            If mclsSynchAction.InProcess Then
                mLog.Verbose(strSource, "skipping synch: action is in process")
            Else
                'clear history
                mLog.Action("", True, False)

                If Not CheckLogin() Then
                    ' A failed login still writes the closing log message below.
                    mLog.Action("Login failed; unable to synch", False, False)
                Else
                    mblnSyncActive = True

                    ' AndAlso means the calendar is only synched when the contact synch returns
                    ' True. The next synch date is only moved forward when both succeed. After a
                    ' failure gdatNextSync stays in the past, so the next timer tick tries again
                    ' instead of waiting a whole interval.
                    If SynchContacts() AndAlso SynchCalendar() Then
                        ' Any index outside 0 to 3 falls back to hourly.
                        Select Case gintAutoSynchInterval
                            Case 0
                                ' Counted from when this synch finishes, not from the old
                                ' scheduled time.
                                gdatNextSync = Now.AddHours(1)
                            Case 1
                                gdatNextSync = Now.AddDays(1)
                            Case 2
                                gdatNextSync = Now.AddDays(7)
                            Case 3
                                gdatNextSync = Now.AddMonths(1)
                            Case Else
                                gdatNextSync = Now.AddHours(1)
                        End Select

                        ' The new schedule is written to the profile message as UTC.
                        SetNextSynch(gdatNextSync)
                    End If
                End If

                'final log message
                mLog.Action("", False, True)
            End If

            ' Cleared on every path, including a skipped or failed synch, so TimerFired is not
            ' blocked for good.
            mblnSyncActive = False
        End Sub
        'check for login.   show dialog until 
        'user supplies credentials or cancels the dialog
        Private Function CheckLogin() As Boolean

            ' Both values must be non-empty to skip the prompt. Values typed into the dialog stay
            ' in memory only; SetSynchProfile writes them out at shutdown.
            If Len(gstrUserName) > 0 And Len(gstrPassword) > 0 Then
                CheckLogin = True
            Else
                ' The dialog repeats only as long as the user neither supplies credentials nor
                ' cancels.
                Dim frm As New frmLogin

                frm.ShowDialog()
                ' Cancelling the dialog returns False and stores nothing.
                If frm.DialogResult = DialogResult.OK Then
                    gstrUserName = frm.txtUserName.Text
                    gstrPassword = frm.txtPassword.Text
                    CheckLogin = True
                Else
                    ' RunSynch logs a failed login and skips the synch.
                    CheckLogin = False
                End If
            End If
        End Function

        Private Sub mcbbAbout_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles mcbbAbout.Click
            ShowAbout()
        End Sub

        Friend Sub InitCancel(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim strSource As String = ClassName & "InitCancel"

            mLog.Info(strSource, "cancelling")
            mclsSynchAction.AbortRequest()
            ' The flag is set after the abort request, so callers polling InitCancelled see it
            ' only once the abort has been asked for.
            mblnInitCancelled = True
        End Sub


        Private Sub mcbbSupport_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles mcbbSupport.Click
            ShowTechSupport()
        End Sub

        Private Function GetHiddenSynchMsg(ByVal folThis As Outlook.MAPIFolder, _
                                            Optional ByVal Create As Boolean = False) As Redemption.MessageItem
            Dim rsiHidden As Redemption.SafeItems = Nothing
            Dim arrVal(0) As Integer

            Dim objHiddenSynch As Redemption.MessageItem = Nothing
            Dim msgDup As Redemption.MessageItem = Nothing
            Dim fldMapi As Redemption.MAPIFolder = Nothing
            Dim rdoTable As Redemption.MAPITable
            Dim rdoTabFilter As Redemption.TableFilter
            Dim rstPT As Redemption.RestrictionProperty


            ' Returns the newest folder synch message, or Nothing. Returns Nothing on error, and
            ' also when none exists and Create is False.
            Try
                'to ensure we get our extant synch message
                'rather than the original Q message that created
                'the folder, search for the message with the latest
                'modification time, which has to be done with a restricted
                'table 

                'see GetProfileMessage for explanation of hidden item creation etc.

                fldMapi = RedemptionLoader.new_MAPIFolder
                fldMapi.Item = folThis
                rsiHidden = fldMapi.HiddenItems

                'with v. 5.0, use MAPITable instead
                rdoTable = rsiHidden.MAPITable

                'add and config a restriction
                arrVal(0) = &HFFF0102     'PR_ENTRYID
                rdoTable.Columns = arrVal

                rdoTabFilter = rdoTable.Filter

                rstPT = rdoTabFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                With rstPT
                    .ulPropTag = &H1A001E     'PR_MESSAGE_CLASS
                    .relop = Redemption.PropsRelop.RELOP_EQ
                    .lpProp = "IPM.Note.CRMTools.FolderSynch"
                End With

                ' With a descending sort on last modification time, the first matching row is the
                ' newest message. That one is kept and every later match is deleted as a
                ' duplicate.
                rdoTable.Sort(&H30080040, True)     'PR_LAST_MODIFICATION_TIME, descending

                Dim rdoRow As Array
                Dim strID As String

                ' No match leaves objHiddenSynch as Nothing.
                If rdoTabFilter.FindFirst(True) Then
                    Do
                        'get first row
                        rdoRow = rdoTable.GetRow()
                        ' Row values are converted to the entry ID string for lookup.
                        strID = GetRowValue(rdoRow.GetValue(0), arrVal(0))

                        If objHiddenSynch Is Nothing Then
                            ' The first row is the newest message, because of the sort above.
                            objHiddenSynch = mobjUtils.GetItemFromID(strID)
                        Else
                            mLog.Verbose("GetHiddenSynchMsg", "deleting duplicate folder synch message in " & folThis.Name & " folder")
                            msgDup = mobjUtils.GetItemFromID(strID)
                            ' Older duplicates are deleted as they are found.
                            msgDup.Delete()
                        End If

                    Loop While rdoTabFilter.FindNext(True)
                End If

                ' A new message is only created when no match was found, so a folder never ends up
                ' with more than one.
                If objHiddenSynch Is Nothing And Create Then
                    'create it
                    mLog.Info("GetHiddenSynchMsg", "creating hidden folder synch message in " & folThis.Name & " folder")
                    ' The message class must match the table restriction above, or the new message
                    ' would not be found next time.
                    objHiddenSynch = fldMapi.HiddenItems.Add("IPM.Note.CRMTools.FolderSynch")
                    With objHiddenSynch
                        .Subject = "CRMTools.FolderSynch"
                        .Save()
                    End With
                End If

                ' Only logs the outcome; the return value is still Nothing.
                If objHiddenSynch Is Nothing Then
                    If Create Then
                        mLog.Info("GetHiddenSynchMsg", "unable to find or create hidden folder synch message in " & folThis.Name & " folder")
                    Else
                        mLog.Info("GetHiddenSynchMsg", "no hidden folder synch message in " & folThis.Name & " folder")
                    End If
                End If
            Catch ex As Exception
                mLog.Error("GetHiddenSynchMsg", ex.ToString)
            End Try

            Return objHiddenSynch
        End Function
        ''' <summary>
        ''' Returns Date.MinValue (Nothing) when the folder has no synch message or the read fails.
        ''' That value means no anchor and a full synch.
        ''' </summary>
        Private Function GetFolderSynchDate(ByVal folThis As Outlook.MAPIFolder) As Date
            Dim strSource As String = ClassName & "GetFolderSynchDate"
            Dim datRet As Date
            Dim intLastSynchID As Integer
            Dim fldHiddenSynch As Redemption.MessageItem


            'get last synch prop, if any, from hidden Outlook message in folder.
            Try
                ' Never creates a message just to read a date.
                fldHiddenSynch = GetHiddenSynchMsg(folThis, False)
                If Not fldHiddenSynch Is Nothing Then
                    ' These named properties belong to a different property set from the profile
                    ' message's, so IDs from one cannot be used on the other.
                    intLastSynchID = fldHiddenSynch.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", _
                        "CRMTools.LastSynchDate") Or PROP_TYPE.PT_SYSTIME
                    ' Holds the UTC time saved by SetFolderSynchDate.
                    datRet = CDate(fldHiddenSynch.Fields(intLastSynchID))
                End If

            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try

            Return datRet
        End Function
        ''' <summary>
        ''' A LastSynch of Nothing deletes the whole synch message, which removes both the date and
        ''' the Init flag.
        ''' </summary>
        Private Sub SetFolderSynchDate(ByVal folThis As Outlook.MAPIFolder, ByVal Init As Boolean, _
                                            ByVal LastSynch As Date)
            'initial synch operation occurs in background thread.
            'But we don't want to mark the folder as init until both folders are inited.
            'Just saving this date would mark the folder as INIT.
            'So when inited, pass TRUE.
            'Note that LastSynch should be UTC; the ToUTC call is done
            'by the calling code, where the LastMod is retrieved from the server

            Dim strSource As String = ClassName & "SetFolderSynchDate"
            Dim blnDeleted As Boolean = False
            Dim intLastSynchID, _
                intInitID As Integer
            Dim fldHiddenSynch As Redemption.MessageItem

            ' A Date of Nothing is Date.MinValue, so any real timestamp takes the save branch.
            If LastSynch = Nothing Then
                'only need to delete the message to remove
                'the last synch date
                fldHiddenSynch = GetHiddenSynchMsg(folThis)
                If Not fldHiddenSynch Is Nothing Then
                    fldHiddenSynch.Delete()
                End If
            Else
                'some value submitted; save date
                Try
                    mLog.Verbose(strSource, "attempting to retrieve hidden message")

                    'create if needed
                    fldHiddenSynch = GetHiddenSynchMsg(folThis, True)
                    With fldHiddenSynch
                        'retrieve the propIDS and set values
                        intInitID = .GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", _
                            "CRMTools.Init") Or PROP_TYPE.PT_BOOLEAN
                        intLastSynchID = .GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", _
                            "CRMTools.LastSynchDate") Or PROP_TYPE.PT_SYSTIME

                        'NOTE IF SETTING THIS TO FALSE THEN DB LOADED
                        'set the init flag
                        .Fields(intInitID) = Init

                        'set the last sync 
                        If Init Then
                            'LastSynch should be UTC at this point
                            mLog.Info(strSource, "setting LastSync for " & folThis.Name & _
                            " to " & LastSynch.ToString & " UTC")

                            ' LastSynch must already be UTC; it is stored as given.
                            .Fields(intLastSynchID) = LastSynch
                        Else
                            mLog.Info(strSource, "clearing LastSync for " & folThis.Name)
                            .Fields(intLastSynchID) = Nothing
                        End If

                        ' Nothing is written until Save is called.
                        .Save()
                    End With
                Catch ex As Exception
                    mLog.Error(strSource, ex.ToString)
                End Try
            End If
        End Sub

        Private Sub ResetAnchors()
            Dim strSource As String = ClassName & "ResetAnchors"
            Dim fldTem As Outlook.MAPIFolder

            Try

                'reset anchors in contact and calendar folders

                'contacts
                mLog.Info(strSource, "resetting sync anchors")
                fldTem = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
                ' Nothing for Init and LastSynch takes the delete branch. The folder's next synch
                ' is then treated as a first one.
                SetFolderSynchDate(fldTem, Nothing, Nothing)        'set to null to delete hidden message (if any)

                'calendar
                fldTem = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
                SetFolderSynchDate(fldTem, Nothing, Nothing)        'set to null to delete hidden message (if any)
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub


        Private Sub ResetAccount()
            'if the user is changing an Outlook profile used for a separate account,
            'reset the SynchAnchor data for the specified folder(s) and clear the contact IDs
            Dim strSource As String = ClassName & "ResetAccount"
            Dim fldTem As Outlook.MAPIFolder

            Try
                'contacts
                'also clean CrmContactID prop of all contacts (UID's same on different system);
                fldTem = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
                ' Both the anchor and the stored contact IDs are cleared. Otherwise old IDs would
                ' match records on the new account.
                SetFolderSynchDate(fldTem, Nothing, Nothing)
                Dim ctct As New OutContact
                ' Clears the stored contact IDs for the whole folder.
                ctct.ClearAllContactIDs(fldTem)
                ctct = Nothing

                'calendar
                fldTem = gobjOlSession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
                SetFolderSynchDate(fldTem, Nothing, Nothing)
                Dim Evt As New OutEvent
                ' Clears stored callback IDs, as is done for contacts above.
                Evt.ClearAllCallBackIDs(fldTem)
                Evt = Nothing
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub mcbbViewLog_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles mcbbViewLog.Click
            ShowLog()
        End Sub

        'either timer event handler or callback when called from
        'main thread
        Public Sub TimerFired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
            Dim strSource As String = ClassName & "TimerFired"

            Try
                ' TimerFired only posts RunSynch and returns, so the timer can tick again while a
                ' posted synch is still running. RunSynch would skip that second call, but
                ' skipping here leaves gdatNextSync alone until the running synch sets it.
                If mblnSyncActive Then
                    'already synching; wait for completion
                    'otherwise RunSynch will trap, but will set next
                    'synch date to the next interval, so we'll miss the synch
                    'entirely
                    Exit Sub
                End If

                ' gdatNextSync is Nothing (Date.MinValue) when no schedule has been saved yet, and
                ' that compares as expired. The first tick after start-up therefore launches a
                ' synch.
                If gdatNextSync.CompareTo(Now) <= 0 Then
                    mLog.Verbose(strSource, "time has expired, launching sync")
                    'ADDIN's running on a Single-threaded Apartment model
                    'run synch on appropriate thread, passing nothing as the arg
                    If Not mobjContext Is Nothing Then
                        Dim cbo As New SendOrPostCallback(AddressOf RunSynch)

                        'asynchronous i.e. don't wait to return
                        mobjContext.Post(cbo, Nothing)
                    Else
                        RunSynch(Nothing)
                    End If
                End If
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub


        Private Sub SetNextSynch(ByVal datNext As Date)
            'tracks next scheduled synch in the profile message 
            Dim strSource As String = ClassName & "SetNextSynch"
            ' Does nothing when the profile message cannot be found or created.
            Dim msgFromProfile As Redemption.MessageItem
            Dim intLastSynchDateID As Integer

            Try
                msgFromProfile = GetProfileMessage()

                If Not msgFromProfile Is Nothing Then

                    'Date: NextScheduledSync
                    intLastSynchDateID = msgFromProfile.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", _
                        1113) Or PROP_TYPE.PT_SYSTIME

                    ' Stored as UTC; GetSynchProfile converts it back with ToLocalTime, so a saved
                    ' schedule keeps the same instant if the machine's time zone changes between
                    ' sessions.
                    msgFromProfile.Fields(intLastSynchDateID) = datNext.ToUniversalTime
                    msgFromProfile.Save()
                End If  'have profile msg
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        'Adds deleted item to xml file on disk (as cache) and hidden msg in profile
        'Signature: add(ID as string(converted number), type as string(Contact or Appointment))
        'Schema:
        '   <msg ID='xxx' Type='Contact'/>

        Private Sub AddToDeleteCache(ByVal ID As String, ByVal MessageType As String)

            Dim strSource As String = ClassName & "AddToDeleteCache"
            Dim xmlCacheDoc As XmlDocument
            Dim ndeRoot As XmlElement
            Dim nde As XmlElement

            Try
                'bail if null id
                If ID.Equals("0") Then Exit Sub

                'load the document from disk if any
                xmlCacheDoc = New XmlDocument

                With xmlCacheDoc
                    .XmlResolver = Nothing
                    If IO.File.Exists(mstrDeleteXMLPath) Then .Load(mstrDeleteXMLPath)

                    ' A file that loaded but has no root element is treated like an empty one.
                    If .DocumentElement Is Nothing Then
                        ' An empty or missing file starts a new msgs root.
                        ndeRoot = .CreateElement("msgs")
                        .AppendChild(ndeRoot)
                    Else
                        ndeRoot = .DocumentElement
                    End If

                    ' Duplicates are checked by ID only. An ID that already appears under any Type
                    ' is not added again.
                    nde = ndeRoot.SelectSingleNode("//msg[@ID='" & ID & "']")

                    If nde Is Nothing Then
                        'add element with specified ID
                        nde = .CreateElement("msg")
                        With nde
                            .SetAttribute("ID", ID)
                            .SetAttribute("Type", MessageType)
                        End With

                        ndeRoot.AppendChild(nde)

                        'save to disk
                        .Save(mstrDeleteXMLPath)

                        'DO NOT save to profile; done after every synch
                    End If
                End With
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Public Sub MergeQueues()

            Dim strSource As String = ClassName & "MergeQueues"
            Dim xmlProfileDoc As XmlDocument
            Dim Q, Qold As XmlElement
            Dim lstRows As XmlNodeList
            Dim strContactID As String
            Dim strID As String
            Dim strType As String
            Dim strXPath As String
            Dim oldNodes As XmlNodeList
            Dim blnChanged As Boolean
            Dim oldNode As XmlNode

            Try
                'run once and only once
                If mblnMerged Then Exit Sub

                'bail if no Q from Profile
                If Len(mstrProfileQ) = 0 Then Exit Sub

                'load the document from the profile Q message
                xmlProfileDoc = New XmlDocument
                xmlProfileDoc.XmlResolver = Nothing
                mLog.Verbose(strSource, "instantiated xmlProfile")
                Try
                    xmlProfileDoc.LoadXml(mstrProfileQ)
                Catch ex As Exception
                    mLog.Error(strSource, "error loading cached delete queue from hidden message :" & ex.Message)
                    ' An unreadable profile queue is abandoned, and mblnMerged stays False.
                    Exit Sub
                End Try

                ' With no disk file, the profile queue is saved as the cache unchanged. Otherwise
                ' each profile entry is added to the disk cache unless an equal entry already
                ' exists there.
                If Len(mstrDeleteXMLPath) Then
                    'have the file on disk
                    If Not IO.File.Exists(mstrDeleteXMLPath) Then
                        'no cache on disk; load same
                        xmlProfileDoc.Save(mstrDeleteXMLPath)
                        ' The profile copy becomes the disk cache as it is, and counts as merged.
                        mblnMerged = True
                        mstrProfileQ = ""
                        Exit Sub
                    Else
                        ' Both copies exist, so entries are merged one by one below.
                        mLog.Verbose(strSource, "found file at " & mstrDeleteXMLPath)
                        Dim xmlQ As New XmlDocument
                        xmlQ.XmlResolver = Nothing

                        'load the xml into string
                        Try
                            xmlQ.Load(mstrDeleteXMLPath)
                        Catch ex As Exception
                            mLog.Error(strSource, String.Format("error loading {0}: {1}; replacing disk file", _
                                                        mstrDeleteXMLPath, ex.Message))
                            'if it doesn't load, replace it with the profile property
                            CleanAndSaveDeleteQ(xmlProfileDoc)
                            ' The replacement file comes from the profile queue, which counts as
                            ' merged.
                            mblnMerged = True
                            mstrProfileQ = ""
                            Exit Sub
                        End Try

                        mLog.Verbose(strSource, "loaded xmlQ")
                        'Q is the root of the disk cache
                        Q = xmlQ.DocumentElement

                        'get the nodelist from the profile Q
                        lstRows = xmlProfileDoc.SelectNodes("//msg")
                        ' Nothing to merge when the profile queue holds no msg elements.
                        If lstRows Is Nothing Then
                            mLog.Verbose(strSource, "'//msg' query returned no nodes")
                            Exit Sub
                        End If

                        mLog.Verbose(strSource, "found existing node list with " & lstRows.Count.ToString & " nodes")

                        ' Each profile entry is checked against the disk cache.
                        For Each datRow As XmlElement In lstRows
                            Qold = Nothing
                            oldNodes = Nothing

                            strContactID = DirectCast(datRow, XmlElement).GetAttribute("ContactID")
                            strID = DirectCast(datRow, XmlElement).GetAttribute("ID")

                            'get the message class
                            strType = DirectCast(datRow, XmlElement).GetAttribute("Type")

                            ' Older entries may use ContactID and MessageType instead of ID and
                            ' Type. Example: <msg ContactID='12'/> with no type attribute becomes
                            ' ID "12", Type "Contact".
                            If Len(strType) = 0 Then
                                If Len(strContactID) > 0 Then
                                    'contacts
                                    strType = "Contact"
                                Else
                                    strType = DirectCast(datRow, XmlElement).GetAttribute("MessageType")
                                End If
                            End If

                            ' The ID falls back to ContactID when ID is missing.
                            If Len(strID) = 0 And Len(strContactID) > 0 Then
                                'contacts used ContactID instead of ID
                                strID = strContactID
                            End If

                            ' The XPath matches both the old and the new attribute names, so an
                            ' entry stored in either form counts as a match.
                            strXPath = "//msg[(@ID = '" & strID & "' or @ContactID= '" _
                                        & strID & "') and (@Type='" _
                                         & strType & "' or @MessageType='" & strType & "')]"

                            'NOTE: 3/25/09: sometimes if the app creashes after a synch, on restart
                            'we'll see a duplicate entry in the profile, and possibly in the disk cache.
                            'This loop will repair the file quickly
                            oldNodes = Q.SelectNodes(strXPath)

                            ' New entries are written only in the ID/Type form.
                            If oldNodes.Count = 0 Then
                                'nothing in the old list, add this one
                                Qold = xmlQ.CreateElement("msg")
                                ' The entry's text is copied along with its normalised attributes.
                                Qold.InnerText = DirectCast(datRow, XmlElement).InnerText
                                Qold.SetAttribute("ID", strID)
                                Qold.SetAttribute("Type", strType)
                                Q.AppendChild(Qold)
                                ' The file is marked for saving.
                                blnChanged = True
                            Else
                                'two or more entries exactly identical
                                Dim i As Integer
                                ' Index 0 is kept and every later match is removed, leaving one
                                ' entry per ID and Type.
                                For i = 1 To oldNodes.Count - 1
                                    'remove all but the first
                                    oldNode = oldNodes(i)
                                    ' Only extra copies are removed; the first match stays.
                                    mLog.Verbose(strSource, String.Format("deleting duplicate node with ID:{0}, Type:{1}", strID, strType))
                                    oldNode.ParentNode.RemoveChild(oldNode)
                                    ' The file is marked for saving.
                                    blnChanged = True
                                Next
                            End If
                        Next

                        'write the Q out to disk if changed
                        If blnChanged Then xmlQ.Save(mstrDeleteXMLPath)
                    End If
                End If

                mblnMerged = True
                ' Cleared after merging, so the same queue is never merged twice.
                mstrProfileQ = ""
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the disk cache from the profile queue, dropping duplicate entries for the same
        ''' ID and type first.
        ''' </summary>
        Private Sub CleanAndSaveDeleteQ(ByVal xmlProfile As XmlDocument)
            Dim strSource As String = ClassName & "CleanAndSaveDeleteQ"
            Dim strType, strID As String
            Dim nlRows As XmlNodeList
            Dim ndeRoot As XmlElement, ndeMsg As XmlElement
            Dim intIndex As Integer

            Try
                ndeRoot = xmlProfile.DocumentElement
                nlRows = ndeRoot.SelectNodes("//msg")

                'iterate through nodes and remove duplicates
                For intIndex = 0 To nlRows.Count - 1
                    ' Each entry's ID and type are worked out before the duplicate check.
                    ndeMsg = nlRows(intIndex)

                    strID = ndeMsg.GetAttribute("ID")
                    strType = ""

                    ' Len returns a number, and any non-zero length counts as True here.
                    If Len(strID) Then
                        strType = ndeMsg.GetAttribute("Type")
                        If Len(strType) = 0 Then
                            strType = ndeMsg.GetAttribute("MessageType")
                        End If
                    Else
                        'contact messages store ID as ContactID, MessageType as "Contact"
                        strID = ndeMsg.GetAttribute("ContactID")
                        strType = "Contact"
                    End If

                    ' Removes every later queued node for this ID and type; the first one stays.
                    RemoveDuplicateIDs(ndeRoot, strID, strType)
                Next

                'save the cleaned doc to disk
                xmlProfile.Save(mstrDeleteXMLPath)
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the first queued node for this ID whose Type, or MessageType when Type is empty,
        ''' matches, and deletes every later one, so that the server gets one delete for the item.
        ''' </summary>
        Private Sub RemoveDuplicateIDs(ByRef xmlRoot As XmlElement, ByVal ID As String, ByVal Type As String)
            Dim strSource As String = ClassName & "RemoveDuplicateIDs"
            Dim oldNodes As XmlNodeList
            Dim oldNode As XmlNode
            Dim strType As String
            Dim blnKept As Boolean

            'this routine accomodates the condition where the CRMContactID
            'in a contact whose synch failed and was queued for later synch
            'is recreated by the ACT sync, and in turn deleted by Outlook
            'contact synch. This resulted in two messages in delete Q with the
            'same contactID, and consequently two deletes on the server
            'which reversed another user's create and update...
            Try
                ' Matches both the new ID and the old ContactID attribute names.
                oldNodes = xmlRoot.SelectNodes("//msg[(@ID='" & ID & "' or @ContactID='" & ID & "')]")
                For Each oldNode In oldNodes
                    ' GetAttribute gives "" for an attribute the entry lacks (older entries).
                    strType = DirectCast(oldNode, XmlElement).GetAttribute("Type")
                    ' An empty Type falls back to MessageType for older entries.
                    If Len(strType) = 0 Then
                        strType = DirectCast(oldNode, XmlElement).GetAttribute("MessageType")
                    End If
                    If strType.Equals(Type) AndAlso Not blnKept Then
                        ' The first match in document order stays queued.
                        blnKept = True
                    ElseIf strType.Equals(Type) Then
                        mLog.Verbose(strSource, String.Format("deleting duplicate node with ID:{0}, Type:{1}", _
                                                                ID, Type))
                        ' Removed from the document; the caller saves the file.
                        oldNode.ParentNode.RemoveChild(oldNode)
                    End If
                Next oldNode
            Catch ex As Exception
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub


        Private Sub GetDeletedContacts(ByRef arrLocal() As com.ralvonex.outlooksync2.Contact)

            Dim strSource As String = ClassName & "GetDeletedContacts"
            Dim xmlCacheDoc As XmlDocument
            Dim ndeRoot As XmlElement
            Dim nde As XmlElement

            Dim idx As Integer
            Dim nlRows As XmlNodeList
            Dim strID As String

            Dim objContact As com.ralvonex.outlooksync2.Contact
            Dim objSynchStatus As com.ralvonex.outlooksync2.SynchStatus

            'add any deleted contacts from the xml cache to arrLocal

            Try
                ' Without a cache file, nothing is added to arrLocal.
                If IO.File.Exists(mstrDeleteXMLPath) Then
                    xmlCacheDoc = New XmlDocument

                    With xmlCacheDoc
                        .XmlResolver = Nothing
                        'load the local xml into string
                        Try
                            .Load(mstrDeleteXMLPath)
                        Catch ex As Exception
                            ' A load failure is only logged. With no root element, nothing is
                            ' queued.
                            mLog.Error(strSource, "error loading DeleteCache.xml: " & ex.Message)
                        End Try

                        'get contact deletes                        
                        ndeRoot = .DocumentElement
                        If Not ndeRoot Is Nothing Then
                            ' Matches either attribute name.
                            nlRows = ndeRoot.SelectNodes("//msg[@Type='Contact' or @MessageType='Contact']")

                            'add to the local array

                            For idx = nlRows.Count - 1 To 0 Step -1
                                nde = nlRows.Item(idx)

                                ' Older entries may store the ID in ContactID instead.
                                strID = nde.GetAttribute("ID")

                                ' Falls back to ContactID for older entries.
                                If Len(strID) = 0 Then strID = nde.GetAttribute("ContactID")
                                ' A non-numeric ID is removed from the cache without being sent.
                                ' Only numeric IDs become server deletes.
                                If IsNumeric(strID) Then
                                    If arrLocal Is Nothing Then
                                        ' First element of a new array.
                                        ReDim arrLocal(0)
                                    Else
                                        'ADD
                                        ReDim Preserve arrLocal(arrLocal.Length)
                                    End If

                                    ' Only the ID and the delete action are set.
                                    objContact = New com.ralvonex.outlooksync2.Contact
                                    ' Filled in before being stored in the array.
                                    With objContact
                                        ' IsNumeric has already been checked, but CInt can still
                                        ' overflow on a very large value.
                                        .ContactID = CInt(strID)

                                        objSynchStatus = New com.ralvonex.outlooksync2.SynchStatus
                                        ' Each queued contact is sent as a server delete.
                                        objSynchStatus.Action = com.ralvonex.outlooksync2.ServerAction.Delete
                                        ' The action is carried in the status.
                                        .Status = objSynchStatus
                                    End With

                                    ' Logged for each delete that is queued.
                                    mLog.Verbose(strSource, "synching delete for ContactID " & objContact.ContactID.ToString)
                                    ' The new contact goes in the last slot.
                                    arrLocal(arrLocal.Length - 1) = objContact
                                End If

                                'remove the processed node
                                nde.ParentNode.RemoveChild(nde)
                            Next idx
                        End If  'have root element

                        'save the updated disk file
                        .Save(mstrDeleteXMLPath)
                    End With    'xmlcached doc
                End If
            Catch ex As Exception
                ' Any error leaves the cache file as it was last saved.
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Private Sub GetDeletedEvents(ByRef arrLocal() As com.ralvonex.outlooksync2.CallBackEvent)

            Dim strSource As String = ClassName & "GetDeletedEvents"
            Dim xmlCacheDoc As XmlDocument
            Dim ndeRoot As XmlElement
            Dim nde As XmlElement

            Dim idx As Integer
            Dim nlRows As XmlNodeList
            Dim strID As String

            Dim objCallbackEvent As com.ralvonex.outlooksync2.CallBackEvent
            Dim objSynchStatus As com.ralvonex.outlooksync2.SynchStatus

            'add any deleted events from the xml cache to arrLocal

            Try
                ' Without a cache file, nothing is added to arrLocal.
                If IO.File.Exists(mstrDeleteXMLPath) Then
                    xmlCacheDoc = New XmlDocument

                    With xmlCacheDoc
                        .XmlResolver = Nothing
                        'load the local xml into string
                        Try
                            .Load(mstrDeleteXMLPath)
                        Catch ex As Exception
                            ' As with contacts, a load failure leaves no root element and nothing
                            ' is queued.
                            mLog.Error(strSource, "error loading delete cache: " & ex.Message)
                        End Try

                        'get appointment deletes                        
                        ndeRoot = .DocumentElement
                        If Not ndeRoot Is Nothing Then
                            ' Unlike contacts, appointment entries are matched only on the Type
                            ' attribute.
                            nlRows = ndeRoot.SelectNodes("//msg[@Type='Appointment']")

                            'add to the local array

                            For idx = nlRows.Count - 1 To 0 Step -1
                                nde = nlRows.Item(idx)

                                ' Appointment entries use only the ID attribute.
                                strID = nde.GetAttribute("ID")

                                ' Non-numeric IDs are removed without being sent.
                                If IsNumeric(strID) Then
                                    If arrLocal Is Nothing Then
                                        ' First element of a new array.
                                        ReDim arrLocal(0)
                                    Else
                                        'ADD
                                        ReDim Preserve arrLocal(arrLocal.Length)
                                    End If

                                    ' Only the ID, the recurrence flag and the delete action are
                                    ' set.
                                    objCallbackEvent = New com.ralvonex.outlooksync2.CallBackEvent
                                    ' Filled in before being stored in the array.
                                    With objCallbackEvent
                                        ' The sign is checked below.
                                        .CallBackID = CInt(strID)

                                        ' A negative ID marks a recurring callback. Example: "-42"
                                        ' is sent as CallBackID 42 with IsRecurring True.
                                        If .CallBackID < 0 Then
                                            .IsRecurring = True
                                            ' The server gets a positive ID.
                                            .CallBackID = 0 - .CallBackID
                                        End If

                                        objSynchStatus = New com.ralvonex.outlooksync2.SynchStatus
                                        ' Each queued event is sent as a server delete.
                                        objSynchStatus.Action = com.ralvonex.outlooksync2.ServerAction.Delete
                                        ' The action is carried in the status.
                                        .Status = objSynchStatus
                                    End With

                                    ' Logged for each delete that is queued.
                                    mLog.Verbose(strSource, "synching delete for CallBackID " & objCallbackEvent.CallBackID.ToString)
                                    ' Each event is placed after any events the caller already put
                                    ' in the array.
                                    arrLocal(arrLocal.Length - 1) = objCallbackEvent
                                End If

                                'remove the node so we don't try to delete it again
                                nde.ParentNode.RemoveChild(nde)
                            Next idx
                        End If  'have doc element

                        'save the updated disk file
                        .Save(mstrDeleteXMLPath)
                    End With    'xmlcached doc
                End If
            Catch ex As Exception
                ' Any error leaves the cache file as it was last saved.
                mLog.Error(strSource, ex.ToString)
            End Try
        End Sub

        Friend Sub InitSyncContext()
            ' The context is captured once, and only on a thread that already has one. Until then
            ' ShowProgress drops cross-thread messages and TimerFired runs the synch on the timer
            ' thread.
            If mobjContext Is Nothing Then
                'process pending user events such as button click
                'on add-in menu
                Application.DoEvents()

                ' A thread without a context leaves mobjContext as Nothing.
                If Not SynchronizationContext.Current Is Nothing Then
                    ' From here on, posts from other threads run on this thread.
                    mobjContext = SynchronizationContext.Current
                    Me.Logger.Info("InitSyncContext", "initialized synchronization context")
                End If
            End If
        End Sub

    End Class

End Namespace
