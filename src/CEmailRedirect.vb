' Plugs mail redirection into an Outlook host engine through IModuleAPI: the engine calls
' YSStartup, the explorer and inspector hooks, the button and menu handlers and YSItemEvent. Mail
' reaches PrepareToRedirectIt in two ways. Toolbar and menu clicks pass forceIt True, which skips
' the send-time windows. Subscribed folder events in automatic mode go through NewMailArrived,
' which first applies the idle check and the filters. PrepareToRedirectIt chooses the reply-to and
' target addresses and reads the SMTP settings. RedirectIt then builds a System.Net.Mail message,
' fills it through CopyEmailBody and ShrinkBodyText, optionally chunks it, attaches saved files
' and sends it; ReleaseMail disposes everything and deletes the temporary files. All options live
' in VB's per-user settings store under m_section and are seeded on first run by EnsureSettings.
' m_engine is set in YSStartup and is used by nearly every other method, so YSStartup must run
' first.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ElnetoShared
''' <summary>
''' The ProgId is the COM name under which this class is registered, so a host can create it by that
''' name with CreateObject.
''' </summary>
<ProgId("CEmailRedirect_NET.CEmailRedirect")> _
Public Class CEmailRedirect
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Key exposes this value as text, and YSStartup stores the same value under the AddInId
    ''' setting.
    ''' </summary>
    Private Const m_addInId As Integer = 37
    ''' <summary>
    ''' The settings section used by every GetSetting and SaveSetting call in this class, so all of
    ''' this module's options sit together in one section; RegistryName hands the same name to the
    ''' engine.
    ''' </summary>
    Private Const m_section As String = "EmailRedirect"
    Private Const m_friendlyName As String = "Mobile Email Redirect"

    ''' <summary>
    ''' Result codes for the IModuleAPI functions. PrepareToRedirectIt compares RedirectIt's result
    ''' against m_success. A function that hits its error handler without an explicit return yields
    ''' the Integer default 0, which equals m_failure.
    ''' </summary>
    Private Const m_success As Integer = 1
    Private Const m_failure As Integer = 0

    Private Declare Function SetUserString Lib "ArmAccess.DLL" ( _
        ByVal Which As Int32, _
        ByVal Str_Renamed As String _
        ) As Byte

    Private Declare Function VBGetUserString Lib "ArmAccess.DLL" ( _
        ByVal Which As Int32 _
        ) As String

    'local instance variables
    Private m_engine As ElnetoInterfaceEngine.IEngineAPI
    ''' <summary>
    ''' One-shot switch read by YSInspectorOpen: while it is True, the next mail inspector gets no
    ''' button or menu entry, and the flag is cleared so later inspectors get them again.
    ''' </summary>
    Private m_inBetaTestSend As Boolean

    Private m_usingOutlook2002OrBetter As Boolean

    ''' <summary>
    ''' Appended to the "Message not sent" boxes that YSButtonAction shows when PrepareToRedirectIt
    ''' returns False.
    ''' </summary>
    Private m_lastErrorReason As String
    ''' <summary>
    ''' The engine hands these ids back to YSButtonAction and YSMenuAction, which compare them to
    ''' decide which control was clicked. The explorer id 1 also serves as the ButtonsWanted default
    ''' in YSExplorerOpen, so a missing setting means the button is shown.
    ''' </summary>
    Private Const m_explorerButtonId As Integer = 1
    Private Const m_inspectorButtonId As Integer = 2
    Private Const m_inspectorMenuId As Integer = 3
    ''' <summary>
    ''' The inspector menu entry is placed under this menu caption; the ampersand marks the
    ''' access-key letter in Office command bars.
    ''' </summary>
    Private Const m_menuName As String = "&Actions"

    '++++++++++++++++++++++++++++++++++++++++++++++++++
    '+++++++++++++++SHARED MODULE ROUTINES+++++++++++++
    '++++++++++++++SHOULD BE SAME IN ALL EXTENSIONS++++++
    '++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Const m_locSMTPPassword As Integer = 4
    '++++++++++++++++++++SHARED FUNCTIONS++++++++++++++++++

    Private Sub Class_Terminate_Renamed()

        ' Drops the engine reference so the class no longer holds the host object.
        m_engine = Nothing

    End Sub


    Private ReadOnly Property Key() As String Implements ElnetoInterfaceEngine.IModuleAPI.Key
        Get
            Key = CStr(m_addInId)
        End Get
    End Property


    Private ReadOnly Property RegistryName() As String Implements ElnetoInterfaceEngine.IModuleAPI.RegistryName
        Get
            RegistryName = m_section
        End Get
    End Property


    Private ReadOnly Property FriendlyName() As String Implements ElnetoInterfaceEngine.IModuleAPI.FriendlyName
        Get
            FriendlyName = m_friendlyName
        End Get
    End Property


    Private ReadOnly Property User() As String Implements ElnetoInterfaceEngine.IModuleAPI.User
        Get
            ' GetSetting returns an empty string when UserName was never saved in this section.
            User = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "UserName")
        End Get
    End Property


    Private ReadOnly Property Version() As String Implements ElnetoInterfaceEngine.IModuleAPI.Version
        Get
            ' Reports the assembly version of this add-in, not a value kept in settings.
            Version = My.Application.Info.Version.ToString
        End Get
    End Property


    ''' <summary>
    ''' Keeps the first engine it receives and does not replace it on later calls. It records
    ''' AddInId and reports m_success only when an engine is held. If the engine argument is Nothing
    ''' on the first call, the result is m_failure and a later call can still set the engine.
    ''' </summary>
    Private Function YSStartup(ByRef Engine As Object) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSStartup

        On Error GoTo ExceptionHandler

        'set a global reference to the engine (if we don't already have it)

        If m_engine Is Nothing Then
            m_engine = Engine
        End If

        SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AddInId", m_addInId)

        ' Returns before the handler label, so the error message below is shown only when an error
        ' really occurs; in that case the function ends with the default 0, which is m_failure.
        Return IIf(m_engine Is Nothing, m_failure, m_success)

ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "EmailRedirect.Startup")
        Err.Clear()

    End Function

    '----------------------------------------------------------------------
    '   YSShutdown: this method is called when MelreLia Outlook Email is closing.
    '   Class object references are set to nothing.
    '----------------------------------------------------------------------

    Private Function YSShutdown() As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSShutdown

        ' Runs the MAPI utility Cleanup, writes a stop entry to the module log and releases the
        ' engine. After this, any method that goes through m_engine fails until YSStartup supplies
        ' an engine again.
        On Error GoTo ExceptionHandler

        Dim log As CLog
        ' A new SSMAPIUtils instance is created only so Cleanup can run on it before the log entry
        ' and before the engine is released.
        Dim mapiUtils As Redemption.MAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
        mapiUtils.Cleanup()
        mapiUtils = Nothing

        log = New CLog
        log.SaveMessage(m_section, "Shutdown", "EmailRedirect is stopping")
        log = Nothing
        m_engine = Nothing

        Exit Function
ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error ocurred during shutdown.  Reason: " & Err.Description, , "EmailRedirect.YSShutdown")

    End Function

    '----------------------------------------------------------------------
    '   Description: this method is called when the admin screen would like
    '   to communicate with this specific Outlook screen
    '----------------------------------------------------------------------
    '
    '  Inputs:  message - up to you what you want to do.
    '  Returns: as above. 
    '----------------------------------------------------------------------

    Private Function YSSendMessage(ByRef theMessage As String) As String Implements ElnetoInterfaceEngine.IModuleAPI.YSSendMessage

        ' A small text protocol keyed on message prefixes. "GetSMTPPassword" returns the
        ' SMTPPassword setting as stored; PrepareToRedirectIt decrypts this same value with
        ' CEncryption before using it. "SetSMTPPassword" followed by text stores that text
        ' unchanged. Any other message, and any error, returns "noerror", because that value is
        ' assigned before the checks.
        On Error GoTo ExceptionHandler

        YSSendMessage = "noerror"

        If Left(theMessage, Len("GetSMTPPassword")) = "GetSMTPPassword" Then

            YSSendMessage = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPPassword")

        ElseIf Left(theMessage, Len("SetSMTPPassword")) = "SetSMTPPassword" Then

            Dim theNewSMTPPassword As String

            ' Takes everything after the prefix: for "SetSMTPPasswordxyz" (18 characters),
            ' Right(theMessage, 18 - 15) yields "xyz". A bare "SetSMTPPassword" stores an empty
            ' string.
            theNewSMTPPassword = Right(theMessage, Len(theMessage) - Len("SetSMTPPassword"))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPPassword", theNewSMTPPassword)
            YSSendMessage = "noerror"

        End If

        Exit Function
ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.YSSendMessage")

    End Function

    '+++++++++++++++++++++++++++++++++++++++++++++++++
    '++++++++++++++++++PER-ADD-IN FUNCTIONS++++++++++++
    '+++++++++++++++++++++++++++++++++++++++++++++++++

    Private Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerOpen

        Dim buttonsWanted As Integer
        Dim subId As Integer

        ' EnsureSettings runs before the subscription, so on first run FolderCount and the
        ' FolderName1, FolderEntryId1 and FolderStoreId1 entries already exist in the section
        ' whose app title and name are passed to the subscription call.
        EnsureSettings()
        subId = m_engine.YSSubscribeToMultipleItemEvents(Me, ElnetoInterfaceEngine.EventSelectors.EventSelectorType.Ysi_MultipleItemEvents, CYSUtil.YSUtil_GetAppTitle, m_section)

        ' On this result FolderCount is written as "0", which also stops EnsureSettings from
        ' seeding defaults again, because it seeds only when FolderCount reads below zero.
        If subId = -2 Then

            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderCount", "0")
            MsgBox("Please be sure to select the folders to watch again in the Elneto Software configuration window.", _
            MsgBoxStyle.OkOnly, "Mobile Email Redirect Folders Reset")

        End If


        ' With no saved value the default is m_explorerButtonId (1), which is nonzero, so the
        ' button appears unless ButtonsWanted has been saved as 0.
        buttonsWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ButtonsWanted", m_explorerButtonId))

        If (buttonsWanted <> 0) Then

            ' A click on this button returns through YSButtonAction with m_explorerButtonId.
            m_engine.YSAddButtonExplorer(Me, m_explorerButtonId, 2117, _
            "Send As Redirected Email", True, explorer, "", "Email Redirect")

        End If

    End Function

    Private Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerClose

    End Function

    Private Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerActivate

    End Function

    Private Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerDeactivate

    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer

    End Function

    Private Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorOpen
        ' Only mail items get controls. The button and the menu entry share one caption; clicks
        ' come back through YSButtonAction with m_inspectorButtonId and through YSMenuAction with
        ' m_inspectorMenuId. Any error is shown in a message box, and the inspector opens
        ' normally.
        On Error GoTo ExceptionHandler


        Dim buttonsWanted As Integer

        If CYSUtil.OutlookTypeName(inspector.CurrentItem) = "MailItem" Then
            If m_inBetaTestSend = False Then

                ' Reads the same ButtonsWanted setting as YSExplorerOpen, so one saved 0 hides
                ' both the explorer button and the inspector controls.
                buttonsWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "ButtonsWanted", 1))

                If (buttonsWanted <> 0) Then

                    m_engine.YSAddButtonInspector(Me, m_inspectorButtonId, 2117, _
                    "Send as redirected email", True, inspector, "", "")

                    m_engine.YSAddMenuInspector(Me, m_inspectorMenuId, 2117, _
                        "Send as redirected email", m_menuName, inspector, "", "", "")

                End If

            Else

                ' Clearing the flag here makes the suppression last for a single inspector only.
                m_inBetaTestSend = False

            End If
        End If

        Exit Function
ExceptionHandler:
        Call CYSUtil.YSUtil_MsgBox(
        "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.YSInspectorOpen")

    End Function
    Private Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorClose

    End Function

    Private Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorActivate

    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorDeactivate

    End Function

    ''' <summary>
    ''' For the explorer button, each selected mail item is redirected in turn with forceIt True, so
    ''' TimeBoundariesAllowSend is not consulted for manual sends. Each item gets its own success or
    ''' failure box, and items that are not mail are skipped silently. The inspector button does the
    ''' same for the item in the active inspector.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSButtonAction
        On Error GoTo ExceptionHandler
        Dim ctr As Integer

        If buttonId = m_explorerButtonId Then

            Dim olApp As Application
            Dim olExplorer As Explorer
            Dim olSelection As Selection
            Dim olSafeItem As Object
            Dim itemCnt As Integer

            olApp = m_engine.olApp
            olExplorer = olApp.ActiveExplorer
            olSelection = olExplorer.Selection
            itemCnt = olSelection.Count
            Me.WriteToLog("YSButtonAction", "Explorer Selection Count: " & itemCnt)

            If itemCnt > 0 Then
                ' Outlook's Selection collection is 1-based, so the loop runs from 1 through
                ' Count.
                For ctr = 1 To itemCnt

                    olSafeItem = olSelection.Item(ctr)

                    If CYSUtil.OutlookTypeName(olSafeItem) = "MailItem" Then

                        ' PrepareToRedirectIt returns True only when RedirectIt reports m_success;
                        ' a blank reply-to address, a cancelled address prompt or a send error all
                        ' lead to the failure box.
                        If Me.PrepareToRedirectIt(olSafeItem, True) Then

                            MsgBox("Message sent successfully", MsgBoxStyle.MsgBoxSetForeground, m_friendlyName)

                        Else

                            MsgBox("Message not sent: " & m_lastErrorReason, MsgBoxStyle.MsgBoxSetForeground, m_friendlyName)

                        End If

                    End If

                    olSafeItem = Nothing

                Next

            Else
                MsgBox("There are no items selected to redirect.", MsgBoxStyle.MsgBoxSetForeground, m_friendlyName)
            End If

            olSelection = Nothing
            olExplorer = Nothing
            olApp = Nothing

        ElseIf buttonId = m_inspectorButtonId Then

            Dim olApp As Outlook.Application
            Dim olInspector As Outlook.Inspector
            Dim olItem As Object

            olApp = m_engine.olApp
            ' The item is taken from whichever inspector is active at click time, not from a
            ' stored reference to the inspector that got the button.
            olInspector = olApp.ActiveInspector
            olItem = olInspector.CurrentItem

            If CYSUtil.OutlookTypeName(olItem) = "MailItem" Then

                If PrepareToRedirectIt(olItem, True) = True Then

                    MsgBox("Message sent successfully", MsgBoxStyle.MsgBoxSetForeground, m_friendlyName)

                Else

                    MsgBox("Message not sent: " & m_lastErrorReason, MsgBoxStyle.MsgBoxSetForeground, m_friendlyName)

                End If

            End If
            olItem = Nothing
            olInspector = Nothing
            olApp = Nothing

        End If

        Exit Function
ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
                "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.YSButtonAction")

    End Function

    ''' <summary>
    ''' Does the same work as the inspector button, with forceIt True, but reports no result to the
    ''' user. Errors raised inside PrepareToRedirectIt are shown by that method's own handler.
    ''' </summary>
    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSMenuAction

        'start by determining if this is our stuff...
        If menuId = m_inspectorMenuId Then

            Dim olApp As Outlook.Application
            Dim olInspector As Outlook.Inspector
            Dim olItem As Object

            olApp = m_engine.olApp
            olInspector = olApp.ActiveInspector
            olItem = olInspector.CurrentItem

            If CYSUtil.OutlookTypeName(olItem) = "MailItem" Then

                Me.PrepareToRedirectIt(olItem, True)

            End If

            olItem = Nothing
            olInspector = Nothing
            olApp = Nothing

        End If

    End Function


    Private Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSHotkeyAction
    End Function

    ''' <summary>
    ''' Handles only the multiple-item-event selector that YSExplorerOpen subscribes to.
    ''' AutomaticModeWanted defaults to "0", so automatic redirection stays off until that setting
    ''' is saved as nonzero. Mail items go to NewMailArrived, and its result is discarded.
    ''' </summary>
    Private Function YSItemEvent(
        ByRef EventSelector As ElnetoInterfaceEngine.EventSelectors.EventSelectorType, _
        ByRef item As Object, _
        ByRef Cancel As Boolean, _
        ByRef folderEntryId As String, _
        ByRef folderStoreId As String) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSItemEvent

        Dim automaticModeWanted As Integer

        If EventSelector = ElnetoInterfaceEngine.EventSelectors.EventSelectorType.Ysi_MultipleItemEvents Then

            automaticModeWanted = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AutomaticModeWanted", "0"))

            If automaticModeWanted <> 0 Then

                'determine if this is for an item we are subscribed to...
                If CYSUtil.OutlookTypeName(item) = "MailItem" Then

                    NewMailArrived(item)

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Forwards to the engine's log and passes Me, so it needs m_engine to be set; calls made after
    ''' YSShutdown would fail here.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)

        m_engine.WriteToLog(Me, functionName, msg)

    End Sub

    ''' <summary>
    ''' Detects the first run by reading FolderCount with a default of "-1": only a missing or
    ''' negative value triggers seeding. lastLineNumber is a breadcrumb that the error box reports,
    ''' so a failure can be placed within the method.
    ''' </summary>
    Private Sub EnsureSettings()
        Dim lastLineNumber As Integer

        On Error GoTo ExceptionHandler
        lastLineNumber = 2

        Dim folderCount As Integer

        folderCount = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderCount", "-1"))

        lastLineNumber = 4

        If folderCount < 0 Then

            'First time that the logic has been invoked...

            Dim selfRemovalNames As String

            lastLineNumber = 6

            ' First-run defaults: redirect all mail, no subject, sender or attachment filters, no
            ' attachments, normal priority, original body format, no address prompt, do not mark
            ' as read, do not save to Sent Items, and From set to the reply-to target. Boolean
            ' values are stored as "True" or "False" through CStr and read back with CBool.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectAllEmail", CStr(True))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SubjectLineEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SubjectLine", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AttachmentNameEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AttachmentName", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFrom", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromAddressEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromAddress", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "IncludeAttachments", CStr(False))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SendWithHighPriority", CStr(False))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AlwaysSendInPlainText", CStr(False))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "PromptForEmailAddresses", CStr(0))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MarkAsRead", CStr(False))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SaveInSentItems", CStr(False))
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "UseFromAddressProxy", CStr(True))

            Dim olApp As Outlook.Application
            Dim olFolder As Outlook.MAPIFolder
            Dim olNamesp As Outlook.NameSpace

            lastLineNumber = 8
            olApp = m_engine.olApp
            olNamesp = olApp.GetNamespace("MAPI")
            ' The default Inbox becomes the only watched folder, saved as folder 1 by name, entry
            ' id and store id.
            olFolder = olNamesp.GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            lastLineNumber = 10

            ' If no Inbox is returned, FolderCount stays unset, so the next call to EnsureSettings
            ' writes all the defaults again.
            If Not olFolder Is Nothing Then

                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderCount", "1")
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderName1", olFolder.Name)
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderEntryId1", olFolder.EntryID)
                SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "FolderStoreId1", olFolder.StoreID)

            End If

            lastLineNumber = 12
            olFolder = Nothing
            olNamesp = Nothing
            olApp = Nothing

            lastLineNumber = 16
            ' SelfRemovalNames is seeded from GetCurrentUser, which returns text such as "Name;
            ' address"; InitializeSelfRemovalNames later splits that text on ";".
            selfRemovalNames = Me.GetCurrentUser(m_engine.olApp)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SelfRemovalNames", selfRemovalNames)

        End If

        Exit Sub
ExceptionHandler:

        ' Defaults saved before the failure stay saved, so the next run may skip seeding if
        ' FolderCount was already written.
        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, , "EmailRedirect.EnsureSettings")

    End Sub

    ''' <summary>
    ''' Returns True only when RedirectIt succeeds. Any other outcome leaves the default False: a
    ''' time window that blocks, a blank reply-to address, a cancelled prompt, a failed send or an
    ''' error. forceIt True, as used by the buttons and the menu, skips the send-time windows;
    ''' NewMailArrived omits it, so automatic sends follow them.
    ''' </summary>
    Private Function PrepareToRedirectIt(ByRef unsafeMailItem As Object, Optional ByRef forceIt As Boolean = False) As Boolean
        On Error GoTo ExceptionHandler

        Dim timeBoundariesAllowIt As Boolean
        Dim replyToDisplayName As String = ""
        Dim replyToSMTPAddress As String = ""
        Dim userToDisplayName As String = ""
        Dim userToSMTPAddress As String = ""
        Dim itemWasAutomaticallySent As Boolean
        Dim lastLineNumber As Integer

        lastLineNumber = 2

        If forceIt Then

            timeBoundariesAllowIt = True

        Else

            ' Passes the local clock time; TimeBoundariesAllowSend compares only its hour and
            ' minute.
            timeBoundariesAllowIt = Me.TimeBoundariesAllowSend(Now)

        End If

        If timeBoundariesAllowIt Then

            Dim cancelled As Boolean
            Dim usingProxy As Boolean
            Dim plainTextWanted As Boolean
            Dim highImportanceWanted As Boolean
            Dim markAsReadWanted As Boolean
            Dim attachmentsWanted As Boolean
            Dim saveInSentItemsWanted As Boolean

            lastLineNumber = 4
            Dim olSafeOrigMailItem As Object
            ' The SSSafeMailItem wrapper is pointed at the raw Outlook item through its item
            ' property; SenderName and the sender's SMTP address are read through this wrapper.
            olSafeOrigMailItem = CreateObject("SSOutlook.SSSafeMailItem")

            olSafeOrigMailItem.item = unsafeMailItem

            lastLineNumber = 6

            cancelled = False

            Dim promptWanted As Integer
            Dim smtpUserName As String

            ' An unsent item keeps its own recipients, and the configured or prompted target
            ' becomes the reply-to address, and possibly the From address; userTo stays empty on
            ' this path. A sent or received item goes to the target as userTo, and the original
            ' sender becomes the reply-to address.
            If unsafeMailItem.Sent <> True Then

                promptWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "PromptForEmailAddresses", "0"))


                ' The Integer is used as a Boolean, so any nonzero PromptForEmailAddresses opens
                ' the address book. DisplayAddressBook returns True when nothing was picked, and
                ' that blocks the send below.
                If promptWanted Then

                    lastLineNumber = 8
                    cancelled = Me.DisplayAddressBook(replyToDisplayName, replyToSMTPAddress)

                Else

                    replyToDisplayName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectToDisplayName")
                    replyToSMTPAddress = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectToEmailAddress")

                End If

            Else

                lastLineNumber = 10
                replyToDisplayName = Trim(olSafeOrigMailItem.SenderName)
                replyToSMTPAddress = Me.GetFromSMTPAddress(olSafeOrigMailItem)

                ' A sender with no display name uses its address as the name, so the reply-to
                ' MailAddress never gets an empty display name from this path.
                If replyToDisplayName = "" Then
                    replyToDisplayName = replyToSMTPAddress
                End If

                lastLineNumber = 12

                promptWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "PromptForEmailAddresses", "0"))

                If promptWanted Then

                    cancelled = Me.DisplayAddressBook(userToDisplayName, userToSMTPAddress)

                Else

                    userToDisplayName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectToDisplayName")
                    userToSMTPAddress = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectToEmailAddress")

                End If

            End If

            ' Only the reply-to address is tested for blank here; the target on the sent-item path
            ' is passed to RedirectIt as it is.
            If Trim(replyToSMTPAddress) <> "" And cancelled = False Then

                Dim replyResult As Integer

                ' Options are read at send time, so a changed setting applies to the next redirect
                ' without a restart.
                attachmentsWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "IncludeAttachments", CStr(False)))
                highImportanceWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SendWithHighPriority", CStr(False)))
                plainTextWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AlwaysSendInPlainText", CStr(False)))
                markAsReadWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MarkAsRead", CStr(False)))
                saveInSentItemsWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SaveInSentItems", CStr(False)))

                smtpUserName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPUserName", "")
                Dim encryption As CEncryption = New CEncryption
                Dim encryptedPassword As String
                Dim smtpPassword As String

                encryptedPassword = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPPassword", "")
                ' The stored password is decrypted with CEncryption before it reaches RedirectIt,
                ' where it becomes the SMTP credential.
                smtpPassword = encryption.Decrypt(encryptedPassword, 13)
                encryption = Nothing

                Dim smtpServer As String
                Dim smtpPort As Integer

                smtpServer = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPMailServer", "")
                usingProxy = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "UseFromAddressProxy", CStr(True)))
                ' Falls back to port 25 when SMTPPortNumber was never saved.
                smtpPort = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SMTPPortNumber", CStr(25)))

                lastLineNumber = 16

                replyResult = Me.RedirectIt(unsafeMailItem, replyToSMTPAddress, replyToDisplayName, _
                    smtpServer, smtpUserName, smtpPassword, smtpPort, _
                    userToSMTPAddress, userToDisplayName, usingProxy, plainTextWanted, highImportanceWanted, _
                    markAsReadWanted, attachmentsWanted, saveInSentItemsWanted)

                ' RedirectIt returns 1 once its final send has succeeded, and 0 when an error came
                ' first.
                If replyResult = m_success Then

                    PrepareToRedirectIt = True

                End If

            Else

              Me.WriteToLog("PrepareToRedirectIt", "Warning: Did not send because at least one address is blank.  userTo: '" _
                    & userToSMTPAddress & "'; and replyTo: '" & replyToSMTPAddress & "'" _
                    & "; Cancelled: " & cancelled)

            End If

            olSafeOrigMailItem = Nothing

        End If

        Exit Function
ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, , "EmailRedirect.PrepareToRedirectIt")

    End Function
    ''' <summary>
    ''' Tests whether the current hour and minute fall in a window whose start is inclusive and
    ''' whose end is exclusive; the date part is ignored. An end hour below the start hour means the
    ''' window wraps past midnight. Equal hours take the same-day branch, where the minutes must
    ''' satisfy both the start and the end rule.
    ''' </summary>
    Private Function TimeFallsBetween(ByRef currentTime As Date, ByRef startingAtHour As Integer, ByRef startingAtMinute As Integer, ByRef endingAtHour As Integer, ByRef endingAtMinute As Integer) As Boolean
        ' Stays False when no branch matches. For example, at 9:15 against 9:30 to 17:00 the hour
        ' equals the start hour, but 15 is less than 30.
        Dim rtnAns As Boolean = False
        ' Wrapping case, for example 22:00 to 4:00. At 23:15 the hour 23 is above 22, so True. At
        ' 3:59 the hour 3 is below 4, so True. At 4:00 the hour equals the end hour and 0 is not
        ' below 0, so False. At 22:00 the minute 0 reaches the start minute 0, so True.
        If endingAtHour < startingAtHour Then
            'Hard requirement they do 10pm to 4am, But ending at 4am into next day. So it is in the next day and can't do compare on integer time values
            If Hour(currentTime) > startingAtHour Or Hour(currentTime) < endingAtHour Then
                'It is correct
                rtnAns = True
            ElseIf Hour(currentTime) = startingAtHour Then
                'See if correct in minutes
                If Minute(currentTime) >= startingAtMinute Then
                    'Correct and we are done
                    rtnAns = True
                End If
            ElseIf Hour(currentTime) = endingAtHour Then
                'See if correct in minutes
                If Minute(currentTime) < endingAtMinute Then
                    'Correct and we are done
                    rtnAns = True
                End If
            End If
        Else
            'We have a more normal case, both hours are in the same day
            If Hour(currentTime) > startingAtHour And Hour(currentTime) < endingAtHour Then
                'Correct and we are done
                rtnAns = True
            ElseIf Hour(currentTime) = startingAtHour Then
                'See if correct in minutes, and before the end minute when the window ends in this hour
                If Minute(currentTime) >= startingAtMinute And (Hour(currentTime) < endingAtHour Or Minute(currentTime) < endingAtMinute) Then
                    'Correct and we are done
                    rtnAns = True
                End If
            ElseIf Hour(currentTime) = endingAtHour Then
                'See if correct in minutes
                If Minute(currentTime) < endingAtMinute Then
                    'Correct and we are done
                    rtnAns = True
                End If
            End If

        End If
        TimeFallsBetween = rtnAns
    End Function
    ''' <summary>
    ''' Reads up to four "only send between" windows and two "never send between" blocks from
    ''' settings on every call. A send is allowed when an enabled window matches, or when no window
    ''' is enabled, and when no enabled never-send block matches. The never-send blocks are checked
    ''' only while the result is still True.
    ''' </summary>
    Private Function TimeBoundariesAllowSend(ByRef currentTime As Date) As Boolean
        On Error GoTo ExceptionHandler
        ' If any settings read or conversion fails, the handler shows a message and the function
        ' ends with this False, so automatic sends are held back.
        TimeBoundariesAllowSend = False
        Dim startTime2Hour, startTime2Minute, startTime3Hour, startTime3Minute, startTime4Hour, startTime4Minute As Integer
        Dim startTime1Hour, startTime1Minute, startTime0Hour, startTime0Minute As Integer
        Dim endTime2Hour, endTime2Minute, endTime3Hour, endTime3Minute, endTime4Hour, endTime4Minute As Integer
        Dim endTime1Hour, endTime1Minute, endTime0Hour, endTime0Minute As Integer
        Dim between0Wanted, between1Wanted, between2Wanted, between3Wanted, between4Wanted As Integer
        Dim neverSend0Wanted, neverSend1Wanted, neverSend2Wanted As Integer
        Dim itsOK As Boolean
        Dim neverSendMatched As Boolean
        Dim notSendTime0Hour, notSendTime0Minute, notSendTime1Hour, notSendTime1Minute As Integer
        Dim notendTime0Hour, notendTime0Minute, notendTime1Hour, notendTime1Minute As Integer

        ' itsOK starts True. When no send window is enabled, every time passes on to the
        ' never-send checks. Windows 2 to 4 are read when an earlier window was enabled and
        ' missed, or when no earlier window is enabled. So the enabled send windows combine as an
        ' OR, and the first match stops the search.
        itsOK = True

        ' Window 1 is read only when OnlySendBetween1 is nonzero; its hour and minute keys default
        ' to "0".
        between1Wanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendBetween1", "0"))
        If (between1Wanted) Then
            startTime1Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt1Hour", "0"))
            startTime1Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt1Minute", "0"))
            endTime1Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt1Hour", "0"))
            endTime1Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt1Minute", "0"))
            itsOK = TimeFallsBetween(currentTime, startTime1Hour, startTime1Minute, endTime1Hour, endTime1Minute)

            Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Start Time 1: " & startTime1Hour & ":" & startTime1Minute _
            & "; End Time 1: " & endTime1Hour & endTime1Minute & "; SendingIt: " & itsOK)

        End If

        'Determine if time is correct since we have another time block we want to check.
        between2Wanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendBetween2", "0"))
        ' Example: window 1 is 8:00 to 12:00 and window 2 is 13:00 to 17:00. At 14:00 window 1
        ' gives False, so window 2 is read and gives True; windows 3 and 4 are then skipped,
        ' because itsOK is True and an earlier window is enabled.
        If (between2Wanted <> 0) And (itsOK = False Or between1Wanted = 0) Then
            startTime2Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt2Hour", "0"))
            startTime2Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt2Minute", "0"))
            endTime2Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt2Hour", "0"))
            endTime2Minute = _
             CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt2Minute", "0"))
            itsOK = TimeFallsBetween(currentTime, startTime2Hour, startTime2Minute, endTime2Hour, endTime2Minute)

            Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Start Time 2: " & startTime2Hour & ":" & startTime2Minute _
            & "; End Time 2: " & endTime2Hour & endTime2Minute & "; SendingIt: " & itsOK)
        End If

        between3Wanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendBetween3", "0"))
        If (between3Wanted <> 0) And (itsOK = False Or (between1Wanted = 0 And between2Wanted = 0)) Then
            startTime3Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt3Hour", "0"))
            startTime3Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt3Minute", "0"))
            endTime3Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt3Hour", "0"))
            endTime3Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt3Minute", "0"))
            itsOK = TimeFallsBetween(currentTime, startTime3Hour, startTime3Minute, endTime3Hour, endTime3Minute)

            Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Start Time 3: " & startTime3Hour & ":" & startTime3Minute _
            & "; End Time 3: " & endTime3Hour & endTime3Minute & "; SendingIt: " & itsOK)
        End If

        between4Wanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendBetween4", "0"))
        ' If every enabled window missed, itsOK is False here, so the never-send block below is
        ' skipped and the function returns False.
        If (between4Wanted <> 0) And (itsOK = False Or (between1Wanted = 0 And between2Wanted = 0 And between3Wanted = 0)) Then
            startTime4Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt4Hour", "0"))
            startTime4Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendStartingAt4Minute", "0"))
            endTime4Hour = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt4Hour", "0"))
            endTime4Minute = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendEndingAt4Minute", "0"))
            itsOK = TimeFallsBetween(currentTime, startTime4Hour, startTime4Minute, endTime4Hour, endTime4Minute)

            Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Start Time 4: " & startTime4Hour & ":" & startTime4Minute _
            & "; End Time 4: " & endTime4Hour & endTime4Minute & "; SendingIt: " & itsOK)
        End If
        'Determine if sent time is still good, or did one of the "SEND AT" times not match range.
        If itsOK Then

            'Send at anytime unless restricted, so see if restricted

            neverSend0Wanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendBetween1", "0"))
            ' The settings NeverSendBetween1 and NeverSendBetween2 are held in the variables
            ' numbered 0 and 1. neverSendMatched starts at its default False, so block 2 is tested
            ' only when block 1 is off or missed.
            If (neverSend0Wanted <> 0) Then
                'Since we have at least one restricted time block. Get that time
                notSendTime0Hour = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendStartingAt1Hour", "0"))
                notSendTime0Minute = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendStartingAt1Minute", "0"))
                notendTime0Hour = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendEndingAt1Hour", "0"))
                notendTime0Minute = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendEndingAt1Minute", "0"))
                'Can never send between one or more times, so see if we match one of them.
                neverSendMatched = TimeFallsBetween(currentTime, notSendTime0Hour, notSendTime0Minute, _
                notendTime0Hour, notendTime0Minute)

                Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Never Start Time 1: " & notSendTime0Hour & ":" & notSendTime0Minute _
                & "; End Time 1: " & notendTime0Hour & notendTime0Minute & "; Falls Between: " & neverSendMatched)
            End If

            'Determine if time is correct since we have another time block we want to check.
            neverSend1Wanted = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendBetween2", "0"))
            If (neverSend1Wanted <> 0) And (neverSendMatched = False) Then
                notSendTime1Hour = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendStartingAt2Hour", "0"))
                notSendTime1Minute = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendStartingAt2Minute", "0"))
                notendTime1Hour = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendEndingAt2Hour", "0"))
                notendTime1Minute = _
                 CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "NeverSendEndingAt2Minute", "0"))
                neverSendMatched = TimeFallsBetween(currentTime, notSendTime1Hour, notSendTime1Minute, _
                notendTime1Hour, notendTime1Minute)

                Call Me.WriteToLog("TimeBoundaryAllowsSend", "Current Time: " & currentTime & "; Never Start Time 2: " & notSendTime1Hour & ":" & notSendTime1Minute _
                & "; End Time 2: " & notendTime1Hour & notendTime1Minute & "; Falls Between: " & neverSendMatched)
            End If
            ' Example: a send window of 8:00 to 18:00 and a never-send block of 12:00 to 13:00. At
            ' 12:30 the window matches, but the block also matches, so the mail is not sent.
            If neverSendMatched Then
                'Falls in a Never Send block, so it doesn't send
                itsOK = False
                Call Me.WriteToLog("TimeBoundaryAllowSend", "Not sending, current time is never allowed")
            End If

        End If

        ' Returns before the handler label; only an error reaches the message box below.
        Return itsOK
ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.TimeBoundariesAllowSend")

    End Function
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+++++++++++++++++++PER ADD-IN FUNCTIONS GO HERE++++++++++++++++++
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Private Function NewMailArrived(ByRef olItem As Object) As Boolean
        ' Automatic path for one arriving mail item. The idle requirement is checked first, then
        ' either RedirectAllEmail or CheckFilter decides whether to redirect. PrepareToRedirectIt
        ' is called without forceIt, so the send-time windows also apply. The result does not
        ' report whether a redirect happened; once past the first log call it is True whether or
        ' not anything was sent.
        Dim username As String
        Dim saveAllEmailWanted As Boolean
        Dim subjectlineWanted, attachmentNameWanted, arrivedByWanted, arrivedFromWanted As Integer
        Dim subjectLine, arrivedFromAddress, arrivedFromName, attachmentName As String
        Dim idleTime, olFolder As Object
        Dim itemID As String
        Dim lastLineNumber As Integer

        On Error GoTo ExceptionHandler
        lastLineNumber = 2
        Me.WriteToLog("NewMailArrived", "Subject: " & olItem.Subject)

        lastLineNumber = 3

        'Preamble:
        'Determine if there are any exceptions to what we are checking for....
        NewMailArrived = True 'means we are OK and leaving...

        'Step1:
        'Make sure we don't need to be in escalate mode (idle time)
        Dim idleTimeWanted As Integer
        Dim idleEscalation As Boolean

        idleEscalation = True
        ' A nonzero OnlySendWhenIdle requires CProcessList to report a running screen saver.
        ' Otherwise the item is left alone, and this method keeps no record from which to redirect
        ' it later.
        idleTimeWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OnlySendWhenIdle", "0"))

        If idleTimeWanted Then
            idleEscalation = False

            Dim procl As CProcessList
            procl = New CProcessList
            If procl.IsScreenSaverRunning = True Then
                Me.WriteToLog("NewMailArrived", "Computer is idle")
                idleEscalation = True
            Else
                Me.WriteToLog("NewMailArrived", "Computer is not idle...exiting")
            End If
            procl = Nothing

        End If

        If idleEscalation Then

            'Step 2:
            'does this fall into the folder the user wants to set up
            'redirection for?  Yes, for now...

            'determine if this is for an item we are subscribed to...

            Dim redirectWanted As Boolean
            Dim mySubjectLineEnabled, myAttachmentNameEnabled As Integer
            Dim myFromAddressEnabled, myFromEnabled As Integer
            Dim mySubject, myAttachmentName, myFromSMTPAddress, myFromName As String

            lastLineNumber = 4
            ' RedirectAllEmail defaults to True, which is also what EnsureSettings seeds, so the
            ' filters below apply only after this setting is saved as False.
            redirectWanted = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "RedirectAllEmail", CStr(True)))

            lastLineNumber = 5
            mySubjectLineEnabled = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SubjectLineEnabled", "0"))

            lastLineNumber = 6
            myAttachmentNameEnabled = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AttachmentNameEnabled", "0"))

            lastLineNumber = 7
            myFromEnabled = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromEnabled", "0"))
            myFromAddressEnabled = _
                CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromAddressEnabled", "0"))

            'Get User entered criteria for comparison.
            lastLineNumber = 8
            ' Filter texts are lowercased before CheckFilter runs; an unsaved setting yields the
            ' lowercased default "not found" as the text to compare.
            mySubject = _
                GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SubjectLine", "Not Found")

            mySubject = LCase(mySubject)

            lastLineNumber = 10
            myAttachmentName = _
                GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "AttachmentName", "Not Found")

            myAttachmentName = LCase(myAttachmentName)

            lastLineNumber = 11
            myFromName = _
                GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFrom", "Not Found")

            myFromName = LCase(myFromName)


            myFromSMTPAddress = _
                GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "EmailFromAddress", "Not Found")

            myFromSMTPAddress = LCase(myFromSMTPAddress)


            lastLineNumber = 12

            Dim redirectDueToFilter As Boolean
            redirectDueToFilter = False

            If CYSUtil.OutlookTypeName(olItem) = "MailItem" Then
                Dim olSafeOrigItem As Object
                Dim olSafeNewItem As Object

                lastLineNumber = 26
                ' olSafeOrigItem holds the raw Outlook item and olSafeNewItem the SSSafeMailItem
                ' wrapper. The filters read through the wrapper, while PrepareToRedirectIt
                ' receives the raw item and wraps it again itself.
                olSafeOrigItem = olItem

                lastLineNumber = 28
                olSafeNewItem = CreateObject("SSOutlook.SSSafeMailItem")

                lastLineNumber = 30
                olSafeNewItem.item = olSafeOrigItem


                lastLineNumber = 32
                redirectDueToFilter = False

                Me.WriteToLog("NewMailArrived", "RedirectAllEmail: " & CStr(redirectWanted))

                If redirectWanted = True Then
                    redirectDueToFilter = True
                Else
                    redirectDueToFilter = CheckFilter(olSafeNewItem, mySubjectLineEnabled, mySubject, _
                        myFromEnabled, myFromName, myFromAddressEnabled, myFromSMTPAddress, _
                        myAttachmentNameEnabled, myAttachmentName)
                End If

                Me.WriteToLog("NewMailArrived", "RedirectWanted: " & CStr(redirectDueToFilter))
                If redirectDueToFilter = True Then

                    Call Me.PrepareToRedirectIt(olSafeOrigItem)

                End If

                olSafeNewItem = Nothing
                olSafeOrigItem = Nothing

            End If

        End If
        lastLineNumber = 40
        NewMailArrived = True
        Me.WriteToLog("NewMailArrived", "Leaving Subject: " & olItem.Subject)
        Exit Function

ExceptionHandler:
        ' After the message box the error is cleared and the function returns whatever result had
        ' been assigned before the failure.
        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & lastLineNumber & "; Reason: " & Err.Description, MsgBoxStyle.OkOnly, "EmailRedirect.NewMailArrived")
        Err.Clear()
        Exit Function

    End Function



    ''' <summary>
    ''' Opens the address book for the user to pick targets. The return value means cancelled: True
    ''' unless at least one recipient comes back. Picked names and addresses are appended to the
    ''' ByRef strings with "; " between entries.
    ''' </summary>
    Private Function DisplayAddressBook(ByRef theDisplayName As String, ByRef theAddress As String) As Boolean

        Dim olAddSel As Redemption.SafeRecipient
        Dim theAddBook As Object
        Dim olRecips As Redemption.SafeRecipients
        Dim mapiUtils As Redemption.MAPIUtils
        Dim ctr As Integer
        DisplayAddressBook = True 'cancelled = true

        mapiUtils = CreateObject("SSOutlook.SSMAPIUtils")

        olRecips = mapiUtils.AddressBook(, "Select 'To' Addresses", , , 1, "Redirect To")

        If Not (olRecips Is Nothing) Then
            For ctr = 1 To olRecips.Count
                DisplayAddressBook = False 'canceled = false

                olAddSel = olRecips.Item(ctr)

                If theDisplayName <> "" Then
                    theDisplayName = theDisplayName & "; "
                    theAddress = theAddress & "; "
                End If

                ' A recipient without a name gets its address in both lists, so the name list and
                ' the address list always hold the same number of entries; RedirectIt walks both
                ' lists in step.
                If olAddSel.Name <> "" Then
                    theDisplayName = theDisplayName & olAddSel.Name
                    theAddress = theAddress & Me.GetRecipientSMTPAddress(olAddSel)

                Else
                    theDisplayName = theDisplayName & Me.GetRecipientSMTPAddress(olAddSel)
                    theAddress = theAddress & Me.GetRecipientSMTPAddress(olAddSel)
                End If

                olAddSel = Nothing

            Next

            olRecips = Nothing

        End If



        ' Cleanup runs whether or not anything was picked.
        mapiUtils.Cleanup()
        mapiUtils = Nothing

    End Function


    ''' <summary>
    ''' Combines the enabled criteria as an OR, in this order: subject, sender display name, sender
    ''' SMTP address, attachment names. Each later criterion is tested only while no earlier one has
    ''' matched. With no criterion enabled the result is the default False. Matching itself is done
    ''' by CYSUtil.YSUtil_Compare.
    ''' </summary>
    Private Function CheckFilter(ByRef olSafeMailItem As Object, ByRef saveBySubjectEnabled As Integer, ByRef textSubject As String,
                                 ByRef saveByFromEnabled As Integer, ByRef textFrom As String, ByRef saveByFromAddressEnabled As Integer, ByRef textFromAddress As String,
                                 ByRef saveByNameEnabled As Integer, ByRef textFileName As String) As Boolean
        Dim i As Integer
        Dim saveitem As Boolean = False
        Dim myAttachment As Redemption.Attachment

        On Error GoTo ExceptionHandler

        Dim fileName, fromName As String
        'assume no match
        Dim theSubject As String = ""
        Dim theDisplayName, theSenderSMTPAddress As String

        WriteToLog("CheckFilter", "SaveBySubjectEnabled: " & CStr(saveBySubjectEnabled))
        WriteToLog("CheckFilter", "SaveByFromEnabled: " & CStr(saveByFromEnabled))
        WriteToLog("CheckFilter", "SaveByNameEnabled: " & CStr(saveByNameEnabled))

        'Compare Subject
        If saveBySubjectEnabled Then
            theSubject = olSafeMailItem.Subject

            saveitem = CYSUtil.YSUtil_Compare(theSubject, textSubject)
            If saveitem Then
                CheckFilter = True
            Else
                CheckFilter = False
            End If

            WriteToLog("CheckFilter", "Comparing subject '" & theSubject & "'")
            WriteToLog("CheckFilter", "to subject '" & textSubject & "'")
            WriteToLog("CheckFilter", "Passed: " & CheckFilter)

        End If

        'Compare Display Name of Sender
        If saveByFromEnabled Then
            If Not CheckFilter Then
                theDisplayName = olSafeMailItem.SenderName

                saveitem = CYSUtil.YSUtil_Compare(theDisplayName, textFrom)
                If saveitem Then
                    CheckFilter = True
                Else
                    CheckFilter = False
                End If

                WriteToLog("CheckFilter", "Comparing from name '" & theDisplayName & "'")
                WriteToLog("CheckFilter", "to from name '" & textFrom & "'")
                WriteToLog("CheckFilter", "Passed: " & CheckFilter)

            End If
        End If

        'Compare SMPT Address of Sender
        If saveByFromAddressEnabled Then
            If Not CheckFilter Then
          theSenderSMTPAddress = Me.GetFromSMTPAddress(olSafeMailItem)

                saveitem = CYSUtil.YSUtil_Compare(theSenderSMTPAddress, textFromAddress)
                If saveitem Then
                    CheckFilter = True
                Else
                    CheckFilter = False
                End If

                WriteToLog("CheckFilter", "Comparing from address '" & theSenderSMTPAddress & "'")
                WriteToLog("CheckFilter", "to from address '" & textFromAddress & "'")
                WriteToLog("CheckFilter", "Passed: " & CheckFilter)

            End If
        End If

        'Compare Attachment Names
        If saveByNameEnabled Then
            If Not CheckFilter Then
                ' textFileName is ByRef, so lowercasing it here also changes the caller's
                ' variable.
                textFileName = LCase(textFileName)
                ' Walks the attachments from last to first and stops at the first match. For each
                ' attachment the display name is compared first, and the file name only when the
                ' display name does not match.
                For i = olSafeMailItem.Attachments.Count To 1 Step -1
                    'assume no match
                    CheckFilter = False
                    'check each attachment to see if it fits criteria

                    myAttachment = olSafeMailItem.Attachments.item(i)

                    '1. Compare User DISPLAY Name
                    fileName = myAttachment.DisplayName

                    WriteToLog("CheckFilter", "Comparing attachment display name '" & fileName & "'")
                    WriteToLog("CheckFilter", "to display name '" & textFileName & "'")

                    saveitem = CYSUtil.YSUtil_Compare(fileName, textFileName)

                    If saveitem Then

                        CheckFilter = True
                        WriteToLog("CheckFilter", "Passed: " & CheckFilter)

                    Else

                        WriteToLog("CheckFilter", "Passed: " & CheckFilter)
                        fileName = myAttachment.FileName


                        saveitem = CYSUtil.YSUtil_Compare(fileName, textFileName)

                        If saveitem Then
                            CheckFilter = True
                        End If
                        WriteToLog("CheckFilter", "Comparing attachment file name '" & fileName & "'")
                        WriteToLog("CheckFilter", "to file name '" & textFileName & "'")
                        WriteToLog("CheckFilter", "Passed: " & CheckFilter)

                    End If
                    myAttachment = Nothing

                    If CheckFilter Then
                        Exit For    'Found one, start processing
                    End If
                Next i
            End If
        End If

        saveitem = CheckFilter

        WriteToLog("CheckFilter", "Leaving " & CheckFilter)

        Exit Function
ExceptionHandler:
        ' On an error the function returns whatever CheckFilter held at that moment, so a
        ' criterion that had already matched still counts.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "EmailRedirect.CheckFilter")

    End Function

    ''' <summary>
    ''' The default "None" marks a missing setting, and only then is the list rebuilt from
    ''' GetCurrentUser and saved. An empty saved list is kept as it is. The semicolon delimiter
    ''' matches the "; " separators that GetCurrentUser puts between name and address.
    ''' </summary>
    Private Function InitializeSelfRemovalNames() As CKeywords

        Dim selfRemovalNames As CKeywords
        Dim selfRemovalNamesList As String

        selfRemovalNames = New CKeywords

        selfRemovalNamesList = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SelfRemovalNames", "None")

        If selfRemovalNamesList = "None" Then

            selfRemovalNamesList = GetCurrentUser(m_engine.olApp)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SelfRemovalNames", selfRemovalNamesList)

        End If

        selfRemovalNames.KeywordListDelimiter = ";"
        selfRemovalNames.KeywordList = selfRemovalNamesList

        InitializeSelfRemovalNames = selfRemovalNames

    End Function
    ''' <summary>
    ''' Returns True when any nonempty phrase appears, case-insensitively, as a substring of the
    ''' recipient's name; failing that, of its SMTP address. For example, the phrase "Sales Desk"
    ''' matches a recipient named "Sales Desk (Main)". A Nothing recipient returns False, and an
    ''' error also returns False after the message box.
    ''' </summary>
    Private Function IsMe(ByRef myAddresses As CKeywords, ByRef recip As Object) As Boolean
        Dim extMapi As CExtendedMAPIProperties
        Dim ctr As Integer
        Dim aword As String
        Dim pos As Integer
        Dim lastLineNumber As Integer

        On Error GoTo ExceptionHandler

        Dim theAddress As String = ""
        Dim myOwnAddress As Boolean
        Dim aSafeRecip As Redemption.AddressEntry
        Dim anEntry As Object
        myOwnAddress = False

        If Not recip Is Nothing Then

            lastLineNumber = 2

            'Step One: remove all recipients we don't want (otherwise copy)
            For ctr = 1 To myAddresses.PhraseCount
                aword = myAddresses.PhraseItem(ctr)
                lastLineNumber = 4
                Call Me.WriteToLog("IsMe", "Comparing names '" & recip.Name & "' and '" & aword & "'")
                ' Empty phrases are skipped because InStr with an empty search string returns the
                ' start position 1, which would count every recipient as a match.
                If aword <> "" Then
                    pos = InStr(1, recip.Name, aword, CompareMethod.Text)

                    If pos > 0 Then
                        myOwnAddress = True
                        Exit For
                    End If
                End If
            Next ctr

            If myOwnAddress Then
                Call Me.WriteToLog("IsMe", "Found myself in the list of reply names")
            End If

            'Second Step: remove all recipients by their address
            If Not myOwnAddress Then

                If Not recip Is Nothing Then

                    lastLineNumber = 6
                    anEntry = recip.AddressEntry
                    If Not anEntry Is Nothing Then

                        lastLineNumber = 8
                        ' Exchange ("EX") entries do not carry an SMTP address in Address, so the
                        ' entry is looked up by ID through the MAPI utility object and
                        ' CExtendedMAPIProperties reads its SMTP address; other entry types use
                        ' recip.Address directly.
                        If anEntry.Type = "EX" Then

                            Dim mapiUtils As Object

                            lastLineNumber = 10
                            mapiUtils = CreateObject("SSOutlook.SSMAPIUtils")
                            aSafeRecip = mapiUtils.GetAddressEntryFromID(anEntry.ID)

                            If Not (aSafeRecip Is Nothing) Then

                                extMapi = New CExtendedMAPIProperties
                                theAddress = extMapi.GetSMTPAddress(aSafeRecip)
                                extMapi = Nothing

                            End If

                            aSafeRecip = Nothing
                            mapiUtils = Nothing

                        Else
                            lastLineNumber = 12
                            theAddress = recip.Address

                        End If

                    End If
                    anEntry = Nothing

                End If

                lastLineNumber = 14
                For ctr = 1 To myAddresses.PhraseCount
                    aword = myAddresses.PhraseItem(ctr)
                    Call Me.WriteToLog("IsMe", "Comparing addresses '" & theAddress & "' and '" & aword & "'")
                    If aword <> "" Then
                        pos = InStr(1, theAddress, aword, CompareMethod.Text)

                        If pos > 0 Then
                            myOwnAddress = True
                            Exit For
                        End If
                    End If
                Next ctr

                If myOwnAddress Then
                    Call Me.WriteToLog("IsMe", "Found myself in the list of reply addresses")
                End If

            End If

        End If

        Return myOwnAddress

ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "EmailRedirect.IsMe")

    End Function

    ''' <summary>
    ''' An Exchange sender is resolved to SMTP through its address entry; a non-Exchange sender, or
    ''' an item with no Sender, falls back to CExtendedMAPIProperties.GetSenderEmailAddress. A
    ''' Nothing item or an error yields an empty string.
    ''' </summary>
    Function GetFromSMTPAddress(ByRef safeItem As Redemption.SafeMailItem) As String
        Dim myExtMapi As CExtendedMAPIProperties
        Dim extMapi As CExtendedMAPIProperties
        Dim safeSender As Redemption.AddressEntry
        Dim senderAddress As String
        senderAddress = ""

        On Error GoTo ExceptionHandler

        extMapi = New CExtendedMAPIProperties

        If Not (safeItem Is Nothing) Then
            safeSender = safeItem.Sender

            If Not safeItem.Sender Is Nothing Then
                If safeSender.Type = "EX" Then

                    senderAddress = extMapi.GetSMTPAddress(safeSender)

                Else

                    senderAddress = extMapi.GetSenderEmailAddress(safeItem)

                End If
            Else
                senderAddress = extMapi.GetSenderEmailAddress(safeItem)

            End If

            safeSender = Nothing

        End If

        extMapi = Nothing

        Return senderAddress

ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.GetFromSMTPAddress")

    End Function

    ''' <summary>
    ''' Gives the address of a recipient in SMTP form, as System.Net.Mail.MailAddress needs, for
    ''' GetRecips and DisplayAddressBook. Exchange entries are resolved through
    ''' CExtendedMAPIProperties, others use the recipient's Address, and a recipient without an
    ''' AddressEntry yields an empty string.
    ''' </summary>
    Function GetRecipientSMTPAddress(ByRef safeRecip As Redemption.SafeRecipient) As String
        Dim extMapi As CExtendedMAPIProperties
        Dim aSafeItem As Redemption.SafeMailItem

        On Error GoTo ExceptionHandler

        Dim theAddress As String = ""

        Dim anEntry As Redemption.AddressEntry
        anEntry = safeRecip.AddressEntry

        If Not anEntry Is Nothing Then

            If anEntry.Type = "EX" Then

                extMapi = New CExtendedMAPIProperties
                theAddress = extMapi.GetSMTPAddress(anEntry)
                extMapi = Nothing

            Else
                theAddress = safeRecip.Address

            End If
        End If
        anEntry = Nothing

        Return theAddress

ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
            "Error occurred.  Reason: " & Err.Description, , "EmailRedirect.GetRecipientSMTPAddress")

    End Function

    ''' <summary>
    ''' Builds the self-removal text from the profile's user name and SMTP address. With name N and
    ''' address A the result is "N; A". If N already contains A, N alone is returned. An empty
    ''' address counts as contained, because String.Contains("") is True, so N comes back unchanged
    ''' even when N is empty.
    ''' </summary>
    Private Function GetCurrentUser(ByRef olApp As Outlook.Application) As String
        Dim lastLineNumber As Integer
        Dim extMapi As CExtendedMAPIProperties
        Dim username As String
        Dim address As String

        On Error GoTo ExceptionHandler

        lastLineNumber = 2
        extMapi = New CExtendedMAPIProperties

        username = extMapi.GetCurrentUser(olApp)
        address = extMapi.GetCurrentUserSMTPAddress(olApp)

        If username.Contains(address) Then

            Return username

        ElseIf username <> "" Then

            If address <> "" Then

                Return username & "; " & address

            Else

                Return username

            End If

        Else

            If address <> "" Then

                ' Reached only when the name is empty and the address is not.
                Return address 'probably won't occur, but sure good to have.

            Else

                Return ""

            End If

        End If

ExceptionHandler:

        ' The error path shows "Continuing..." and returns Nothing for the String, so the callers
        ' store an empty or Nothing value as SelfRemovalNames.
        Call CYSUtil.YSUtil_MsgBox(
                    "Error occurred retrieving current user name." & _
                    "  LastLineNumber: " & lastLineNumber & "; Reason: " & Err.Description & vbCrLf & "Continuing...", MsgBoxStyle.OkOnly, "EmailRedirect.GetCurrentUser")

    End Function


    ''' <summary>
    ''' Turns each saved option into a flag on CShrinkText, which Execute then applies to the text.
    ''' The MinimumChunkSize options pad the result with spaces to a minimum length. A body already
    ''' shorter than the minimum is padded without being shrunk.
    ''' </summary>
    Private Function ShrinkBodyText(ByRef origBody As String) As String
        Dim theShrinker As CShrinkText
        Dim theShrunkenBody As String
        Dim basicWhiteSpaceRemovalWanted As Integer
        Dim whiteSpaceRemovalWanted As Integer
        Dim vowelRemovalWanted As Integer
        Dim basicIMConversionWanted As Integer
        Dim originalMessageRemovalWanted As Integer
        Dim chunkSize As String
        Dim minChunkNeeded As Integer

        theShrinker = New CShrinkText

        'Check to see if any shrink functions have been requested.
        basicWhiteSpaceRemovalWanted = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "TakeOutBasicWhiteSpace", CStr(0)))

        If basicWhiteSpaceRemovalWanted <> 0 Then
            theShrinker.TakeOutBasicWhiteSpace = True

        End If


        whiteSpaceRemovalWanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "TakeOutWhiteSpace", CStr(0)))

        If whiteSpaceRemovalWanted <> 0 Then

            theShrinker.TakeOutWhiteSpace = True

        End If

        vowelRemovalWanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "TakeOutVowels", CStr(0)))

        If vowelRemovalWanted <> 0 Then

            theShrinker.TakeOutVowels = True

        End If

        basicIMConversionWanted = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "BasicIMTranslationsWanted", CStr(0)))

        If basicIMConversionWanted <> 0 Then

            theShrinker.BasicIMTranslationsWanted = True

        End If

        originalMessageRemovalWanted = _
            CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "TakeOutOriginalMessage", CStr(0)))

        If originalMessageRemovalWanted <> 0 Then

            theShrinker.TakeOutOriginalMessage = True
            ' The marker text defaults to "----- Original Message -----" when
            ' OriginalMessageMarker was never saved.
            theShrinker.OriginalMessageMarker = _
            GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "OriginalMessageMarker", _
            "----- Original Message -----")
        End If

        'Check to see if they want to pad out the body to some minimum size
        minChunkNeeded = _
        CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MinimumChunkSizeWanted", CStr(0)))

        If minChunkNeeded <> 0 Then

            chunkSize = _
            GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MinimumChunkSize", CStr(0))
            ' The string setting is converted to a number for the comparison and for Space. With a
            ' minimum of 200, a 150-character body gets 50 spaces and no shrinking. A
            ' 300-character body shrunk to 180 characters gets 20 spaces.
            If (Len(origBody) < chunkSize) Then
                theShrunkenBody = origBody & Space(chunkSize - Len(origBody))
            Else
                theShrunkenBody = theShrinker.Execute(origBody)
                If Len(theShrunkenBody) < chunkSize Then
                    theShrunkenBody = theShrunkenBody & Space(chunkSize - Len(theShrunkenBody))
                End If

            End If

        Else

            theShrunkenBody = theShrinker.Execute(origBody)

        End If
        ShrinkBodyText = theShrunkenBody
    End Function

    ''' <summary>
    ''' Sets IsBodyHtml and Body on the outgoing message from the source item's BodyFormat and the
    ''' force flag, putting To and CC lines in front of the text. Body formats other than plain,
    ''' rich text and HTML leave the body unset. Errors are shown and swallowed, so RedirectIt goes
    ''' on with whatever body was set.
    ''' </summary>
    Private Sub CopyEmailBody(ByRef toSMTPMail As System.Net.Mail.MailMessage, ByRef fromSafeOrigMail As Object, ByRef forcePlainTextWanted As Boolean)
        Dim shrunkenBody As String
        Dim bodyFormat As String
        Dim lastLineNumber As Integer

        On Error GoTo ExceptionHandler

        Dim body As String
        Dim olApp As Outlook.Application
        Dim olNamesp As Outlook.NameSpace
        Dim olOrigItem As Object
        Dim olNewItem As Object
        Dim lastErr As String
        Dim results As MsgBoxResult

        lastLineNumber = 2
        Me.WriteToLog("CopyEmailBody", "Format: " & fromSafeOrigMail.BodyFormat.ToString)

        If forcePlainTextWanted Then

            'DOWNCONVERT TO PLAIN TEXT FOR THE FORWARDED MAIL
            lastLineNumber = 4
            ' Rich text is handled like plain text here: the item's Body property supplies the
            ' unformatted text.
            If fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatPlain Or fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatRichText Then
                lastLineNumber = 6
                'Text or Rich Text -
                'this method is used for us to convert the message to plaintext...and avoid all those
                'rich text, etc. shortcomings.

                toSMTPMail.IsBodyHtml = False

                body = fromSafeOrigMail.Body
                body = "To: " & fromSafeOrigMail.To & vbCrLf &
                       "CC: " & fromSafeOrigMail.CC & vbCrLf & body
                shrunkenBody = Me.ShrinkBodyText(body)

                toSMTPMail.Body = shrunkenBody

            ElseIf fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatHTML Then

                lastLineNumber = 8

                ' The item's Session is used to reopen it by EntryID. An item that was never saved
                ' has an empty EntryID, and in that case a message is shown and the body stays
                ' unset.
                olNamesp = fromSafeOrigMail.Session

                'Need to create a plain text copy by duplicating the message from its entry id,
                'changing the copy to plain text, and then deleting the copy.

                If fromSafeOrigMail.EntryID = "" Then

                    lastErr = "Error occurred.  EntryId is null."
                    results = MsgBoxResult.Ok

                    CYSUtil.YSUtil_MsgBox(lastErr, results, "EmailRedirect.CopyEmailBody")

                Else

                    olOrigItem = olNamesp.GetItemFromID(fromSafeOrigMail.EntryID)
                    ' Working on a copy leaves the original item's body format untouched.
                    olNewItem = olOrigItem.Copy
                    lastLineNumber = 10
                    'NOTE:  MUST BE IN THIS ORDER BECAUSE IT WILL TURN AN HTML TO RTF WHICH DOESN'T WORK!s
                    olNewItem.BodyFormat = OlBodyFormat.olFormatPlain
                    olNewItem.Save()
                    lastLineNumber = 14

                    toSMTPMail.IsBodyHtml = False

                    body = olNewItem.Body
                    body = "To: " & fromSafeOrigMail.To & vbCrLf & _
                           "CC: " & fromSafeOrigMail.CC & vbCrLf & body
                    shrunkenBody = Me.ShrinkBodyText(body)

                    toSMTPMail.Body = shrunkenBody

                    lastLineNumber = 16

                    ' Deleting the copy moves it to Deleted Items, so the engine then removes it
                    ' there by subject, which the copy shares with the original.
                    olNewItem.Delete()

                    Call m_engine.YSDeleteFromOutlookFolder(OlDefaultFolders.olFolderDeletedItems, olOrigItem.Subject)

                    olNewItem = Nothing
                    olOrigItem = Nothing
                    olNamesp = Nothing

                End If
            End If

        Else   'User wanted text as the original format

            lastLineNumber = 18

            If fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatPlain Or fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatRichText Then

                lastLineNumber = 20

                ' Plain and rich text go through ShrinkBodyText on this path as well, so the
                ' shrink and padding options apply even when the original format is kept.
                toSMTPMail.IsBodyHtml = False

                lastLineNumber = 21

                body = fromSafeOrigMail.Body
                body = "To: " & fromSafeOrigMail.To & vbCrLf & _
                       "CC: " & fromSafeOrigMail.CC & vbCrLf & body
                shrunkenBody = Me.ShrinkBodyText(body)

                toSMTPMail.Body = shrunkenBody
            ElseIf fromSafeOrigMail.BodyFormat = OlBodyFormat.olFormatHTML Then

                lastLineNumber = 22

                ' HTML stays HTML and does not pass through ShrinkBodyText, so the shrink and
                ' padding options do not apply to it.
                toSMTPMail.IsBodyHtml = True

                body = "<body><p><strong>To:</strong> " & fromSafeOrigMail.To & "<br />" &
                        "<strong>CC:</strong> " & fromSafeOrigMail.CC & "<br />" &
                        "<br /></p>"

                Dim htmlBody As String

                htmlBody = fromSafeOrigMail.HTMLBody

                ' Replaces every case-insensitive occurrence of the exact text "<body>" with the
                ' To and CC header block. A body tag that carries attributes does not match, and
                ' then no header is inserted.
                htmlBody = Replace(htmlBody, "<body>", body, 1, -1, CompareMethod.Text)
                toSMTPMail.Body = htmlBody

            End If
        End If

        Exit Sub

ExceptionHandler:

        lastErr = "Error occurred at line " & lastLineNumber & " with body format: " & bodyFormat & ".  Reason: " & Err.Description
        results = MsgBoxResult.Ok

        CYSUtil.YSUtil_MsgBox(lastErr, results, "EmailRedirect.CopyEmailBody")

    End Sub

    ''' <summary>
    ''' Appends the name and SMTP address of each recipient of the wanted type to two collections
    ''' kept in step, so index i in both refers to the same recipient. The collections are 1-based,
    ''' as the callers' loops expect.
    ''' </summary>
    Private Function GetRecips(ByRef mySafeRecipients As Redemption.SafeRecipients, _
    ByRef recipientTypeWanted As Outlook.OlMailRecipientType, _
    ByRef smtpDisplayNames As Collection, _
    ByRef smtpAddresses As Collection) As Boolean
        Dim olSafeRecip As Redemption.SafeRecipient
        Dim I As Integer
        For I = 1 To mySafeRecipients.Count
            olSafeRecip = mySafeRecipients.Item(I)
            If olSafeRecip.Type = recipientTypeWanted Then
                smtpDisplayNames.Add(olSafeRecip.Name)
                smtpAddresses.Add(Me.GetRecipientSMTPAddress(olSafeRecip))
            End If
            olSafeRecip = Nothing
        Next I

    End Function

    ''' <summary>
    ''' The result is cached in the UserSMTPAddress setting; once a nonempty value is saved, the
    ''' profile is not queried again. Exchange users are read through the PR_SMTP_ADDRESS field, and
    ''' other users through Address. An empty result is saved as empty and queried again on the next
    ''' call.
    ''' </summary>
    Private Function GetCurrentUserSMTPAddress(ByRef olApp As Outlook.Application) As String

        Dim lastLineNumber As Integer
        Dim olSafeCurrentUser As Redemption.SafeCurrentUser

        On Error GoTo ExceptionHandler

        lastLineNumber = 2

        Dim username As String = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "UserSMTPAddress")


        If username = "" Then

            olSafeCurrentUser = CreateObject("SSOutlook.SSSafeCurrentUser")

            lastLineNumber = 4
            If olSafeCurrentUser.Type = "EX" Then

                lastLineNumber = 6
                username = olSafeCurrentUser.Fields(CExtendedMAPIProperties.PR_SMTP_ADDRESS)

            Else

                lastLineNumber = 8
                username = olSafeCurrentUser.Address

            End If
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "UserSMTPAddress", username)

        End If

        Return username

ExceptionHandler:

        Call CYSUtil.YSUtil_MsgBox(
                "Error occurred retrieving current user name." & _
                "  LastLineNumber: " & lastLineNumber & "; Reason: " & Err.Description & vbCrLf & "Continuing...", MsgBoxStyle.OkOnly, "EmailRedirect.GetCurrentUserSMTPAddress")
        olSafeCurrentUser = Nothing

    End Function
    ''' <summary>
    ''' Builds one System.Net.Mail message from the item and sends it through SmtpClient. The steps
    ''' run in this order: client setup, body, subject and priority, recipients and From (which
    ''' depend on whether the item was sent), optional chunked sends or truncation, attachments
    ''' saved to files, the final send, then mark as read and a copy to Sent Items. It returns 1
    ''' once the final send succeeds and 0 when an error comes first.
    ''' </summary>
    Private Function RedirectIt(ByRef unsafeMailItem As Object, ByRef replyToAddress As String, ByRef replyToDisplayName As String, _
               ByRef smtpServer As String, ByRef smtpAccount As String, ByRef smtpPassword As String, ByRef smtpPortNumber As Integer, _
               Optional ByRef userToAddress As String = "", Optional ByRef userToDisplayName As String = "", _
               Optional ByRef useFromAddressProxy As Boolean = True, Optional ByRef forcePlainTextWanted As Boolean = True, _
               Optional ByRef sendWithHighImportanceWanted As Boolean = False, Optional ByRef markAsReadWanted As Boolean = False, _
               Optional ByRef includeAttachments As Boolean = False, Optional ByRef saveInSentItems As Boolean = False) As Integer

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'PRIMARY CONVERSION FUNCTION

        'Make a copy of the email to be redirected, create a message and send it through the
        'proper server.

        On Error GoTo ExceptionHandler

        Dim i, currentBlock, nextBlock, chunkCounter, actualBlockSize, allowWholeAttachments As Integer
        Dim shrunkenBody, body, tmpFolderName, fileName, originalFileNameAndPath, newFileNameAndPath, newFileName As String
        Dim tmpFieldLen, startingLoc, commaLoc, finishingLoc As Integer
        Dim tmpPosition, tmpLen As Integer
        Dim olApp As Outlook.Application
        Dim olAttachment As Outlook.Attachment
        Dim olItem As Object
        Dim olSafeOrigItem As Object
        Dim iRealAttachments As CRealAttachments
        Dim attachTof As CDataToFile
        Dim mailAttachment As System.Net.Mail.Attachment
        Dim replyToMailAddress As System.Net.Mail.MailAddress
        Dim toMailAddress As System.Net.Mail.MailAddress
        Dim fromMailAddress As System.Net.Mail.MailAddress
        Dim networkCredentials As System.Net.NetworkCredential
        Dim mailMessage As System.Net.Mail.MailMessage
        Dim mailClient As System.Net.Mail.SmtpClient
        Dim ccMailAddress As System.Net.Mail.MailAddress
        Dim msgBoxWanted As String
        Dim lastLineNumber As Integer
        Dim numberOfSuccessfulSends As Integer = 0

        shrunkenBody = ""


        ' The wait cursor is set here and reset on both the normal path and the error path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        lastLineNumber = 2

        Dim olSafeNewItem As Object
        olSafeNewItem = CreateObject("SSOutlook.SSSafeMailItem")

        lastLineNumber = 6
        olSafeNewItem.item = unsafeMailItem

        mailMessage = New System.Net.Mail.MailMessage

        lastLineNumber = 10
        ' Credentials are attached even when the account name is empty; TLS, however, is tied to a
        ' nonempty account.
        networkCredentials = _
        New System.Net.NetworkCredential(smtpAccount, smtpPassword)

        mailClient = New System.Net.Mail.SmtpClient()

        lastLineNumber = 11
        mailClient.Credentials = networkCredentials

        lastLineNumber = 12
        mailClient.Host = smtpServer

        lastLineNumber = 13
        mailClient.Port = smtpPortNumber
        ' With an SMTP account the login and the mail go over an encrypted (STARTTLS) connection.
        mailClient.EnableSsl = (smtpAccount <> "")

        'LANGUAGE TRANSLATION IF WANTED
        '------------------------
        lastLineNumber = 14
        msgBoxWanted = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "Language", "English")

        Select Case msgBoxWanted

            Case "English"

            Case "Japanese"

            Case "Chinese"

        End Select


        'LOAD APPROPRIATE FIELDS INTO THE MAIL OBJECT BEFORE SENDING...
        '-----------------------

        lastLineNumber = 16
        ' forcePlainTextWanted (AlwaysSendInPlainText) chooses plain text over the item's original
        ' format. Chunking and truncation below then cut whatever body this produces, HTML markup
        ' included.
        Call CopyEmailBody(mailMessage, olSafeNewItem, forcePlainTextWanted)

        lastLineNumber = 18
        ' Chunked sends below reuse this subject for every part.
        mailMessage.Subject = olSafeNewItem.Subject

        lastLineNumber = 20
        'MARK EMAIL AS HIGH IMPORTANCE
        If sendWithHighImportanceWanted Then
            mailMessage.Priority = Net.Mail.MailPriority.High
        Else
            mailMessage.Priority = Net.Mail.MailPriority.Normal
        End If

        lastLineNumber = 22
        ' An unsent item keeps its own To, CC and BCC recipients. GetRecips runs once per
        ' recipient type with fresh collections each time.
        If olSafeNewItem.Sent <> True Then

            'USER WANTS TO REDIRECT AS AN ORIGINAL (ASSUME NOT SENT YET):
            Me.WriteToLog("RedirectIt", "Redirecting new email with subject: '" & olSafeNewItem.Subject & "' to " & replyToAddress)

            lastLineNumber = 24

            Dim oneToAddress As System.Net.Mail.MailAddress
            Dim displayNames, addresses As Collection
            Dim ctr As Integer

            displayNames = New Collection
            addresses = New Collection

            Me.GetRecips(olSafeNewItem.recipients, Outlook.OlMailRecipientType.olTo, _
                displayNames, addresses)

            For ctr = 1 To displayNames.Count

                lastLineNumber = 26
                oneToAddress = New System.Net.Mail.MailAddress(addresses(ctr), displayNames(ctr))
                mailMessage.To.Add(oneToAddress)
                oneToAddress = Nothing

            Next ctr

            displayNames = Nothing
            addresses = Nothing

            lastLineNumber = 28

            displayNames = New Collection
            addresses = New Collection

            Me.GetRecips(olSafeNewItem.recipients, Outlook.OlMailRecipientType.olCC, _
               displayNames, addresses)

            For ctr = 1 To displayNames.Count

                lastLineNumber = 30
                Dim oneCCAddress As System.Net.Mail.MailAddress
                oneCCAddress = New System.Net.Mail.MailAddress(addresses(ctr), displayNames(ctr))
                mailMessage.CC.Add(oneCCAddress)
                oneCCAddress = Nothing

            Next ctr

            displayNames = Nothing
            addresses = Nothing

            lastLineNumber = 32

            displayNames = New Collection
            addresses = New Collection

            Me.GetRecips(olSafeNewItem.recipients, Outlook.OlMailRecipientType.olBCC, _
                displayNames, addresses)

            For ctr = 1 To displayNames.Count

                lastLineNumber = 34
                Dim oneBCCAddress As System.Net.Mail.MailAddress
                oneBCCAddress = New System.Net.Mail.MailAddress(addresses(ctr), displayNames(ctr))
                mailMessage.Bcc.Add(oneBCCAddress)
                oneBCCAddress = Nothing

            Next ctr

            displayNames = Nothing
            addresses = Nothing

            lastLineNumber = 46

            replyToMailAddress = _
                New System.Net.Mail.MailAddress(replyToAddress, replyToDisplayName)

            mailMessage.ReplyTo = replyToMailAddress

            ' With the proxy option, From is the reply-to target; otherwise it is the current
            ' user's SMTP address from GetCurrentUserSMTPAddress.
            If useFromAddressProxy Then
                fromMailAddress = _
                    New System.Net.Mail.MailAddress(replyToAddress, replyToDisplayName)

                mailMessage.From = fromMailAddress

            Else

                Dim accountFrom As String

                accountFrom = Me.GetCurrentUserSMTPAddress(m_engine.olApp)

                fromMailAddress = _
                    New System.Net.Mail.MailAddress(accountFrom)

                mailMessage.From = fromMailAddress

            End If
        Else

            'USER WANTS TO REDIRECT AS REDIRECT (SAME PROCESS AS BEFORE):
            Me.WriteToLog("RedirectIt", "Redirecting existing email with subject: '" & olSafeNewItem.Subject & "' to " & userToAddress)

            lastLineNumber = 60

            Dim lastAddressChar, firstAddressChar As Integer
            Dim addressItem As String
            Dim firstNameChar As Integer
            Dim nameItem As String

            '------------------------------------------------------------------
            ' 8.0.4024 changes to handle multiple email addresses and names
            ' in string format.
            '------------------------------------------------------------------
            'Remove keyboard artifact at end of string if it exists so we can properly save size limited string in registry.
            If Right(userToAddress, 1) = ";" Then
                ' A trailing ";" is removed so the loop below does not produce an empty last
                ' entry.
                userToAddress = Left(userToAddress, Len(userToAddress) - 1)
            End If
            'Strip off the last delimiter for the names list if there is one.
            If Right(userToDisplayName, 1) = ";" Then
                userToDisplayName = Left(userToDisplayName, Len(userToDisplayName) - 1)
            End If

            firstNameChar = 1
            commaLoc = InStr(firstNameChar, userToDisplayName, ";", CompareMethod.Binary)

            'determine first possible location of a username
            firstAddressChar = 1
            ' Example: addresses "a@x;b@y;" and names "A;B;". After trimming, the first ";" is at
            ' 4, so the loop adds a@x as A, and the next search finds no ";". The remaining "b@y"
            ' and "B" are added after the loop. The names list needs at least as many ";" as the
            ' addresses list, because each name is cut at commaLoc.
            lastAddressChar = InStr(firstAddressChar, userToAddress, ";", CompareMethod.Binary)

            'walk through the email addresses to change the TO name...
            'Get one address element at a time into a variable seperated by
            'semicolons, keep going with list while anything is left.
            While lastAddressChar <> 0
                lastLineNumber = 62
                addressItem = Mid(userToAddress, firstAddressChar, lastAddressChar - firstAddressChar)
                firstAddressChar = lastAddressChar + 1
                'Get one name element into variable seperated by
                'semicolons.
                lastLineNumber = 64
                nameItem = Mid(userToDisplayName, firstNameChar, commaLoc - firstNameChar)
                firstNameChar = commaLoc + 1
                lastLineNumber = 66
                Dim oneToAddress As System.Net.Mail.MailAddress
                oneToAddress = _
                        New System.Net.Mail.MailAddress(addressItem, nameItem)

                mailMessage.To.Add(oneToAddress)

                Me.WriteToLog("CCIt", "Successfully added " & nameItem & " (" & addressItem & ") as a recipient")

                lastLineNumber = 68
                'find next address character

                lastAddressChar = InStr(firstAddressChar, userToAddress, ";", CompareMethod.Binary)
                'Find addition name in list for multiple recipients
                commaLoc = InStr(firstNameChar, userToDisplayName, ";", CompareMethod.Binary)

            End While
            'It was an Address with with no semicolons Assume it was previously recorded and selected.
            If firstAddressChar = 1 Then
                ' No ";" was found, so the whole address and name strings form a single recipient.
                addressItem = userToAddress
                nameItem = userToDisplayName
            Else
                lastLineNumber = 70
                ' Takes the text after the last ";": for "a@x;b@y", firstAddressChar is 5 and the
                ' length is 7 - 4 = 3, giving "b@y".
                addressItem = Mid(userToAddress, firstAddressChar, Len(userToAddress) - (firstAddressChar - 1))
                nameItem = Mid(userToDisplayName, firstNameChar, Len(userToDisplayName) - (firstNameChar - 1))
            End If
            lastLineNumber = 72

            Dim otherOneToAddress As System.Net.Mail.MailAddress
            otherOneToAddress = _
                    New System.Net.Mail.MailAddress(addressItem, nameItem)

            mailMessage.To.Add(otherOneToAddress)

            Me.WriteToLog("CCIt", "Successfully added " & nameItem & " (" & addressItem & ") as a recipient")

            lastLineNumber = 74

            'USER WANTS TO REDIRECT AS FORWARDED (THIS MEANS THAT WE WILL SAVE THE REPLY TO THE SENDER AND THE CURRENT
            'USER WILL BE THE ONE IN THE TO FIELD.
            replyToMailAddress = _
                   New System.Net.Mail.MailAddress(replyToAddress, replyToDisplayName)

            ' On this path the reply-to is the original sender, so replies from the target go back
            ' to that sender.
            mailMessage.ReplyTo = replyToMailAddress

            If useFromAddressProxy Then
                mailMessage.From = replyToMailAddress
            Else

                Dim accountFrom As String

                accountFrom = Me.GetCurrentUserSMTPAddress(m_engine.olApp)

                fromMailAddress = _
                    New System.Net.Mail.MailAddress(accountFrom)

                mailMessage.From = fromMailAddress


            End If

        End If

        lastLineNumber = 80

        'NOW ASSESS WHETHER OR NOT WE ARE GOING TO DIVIDE UP DATA INTO CHUNKS...

        Dim maxChunkSize As Integer
        Dim maxChunkSizeWanted As Integer
        Dim multipleChunksWanted As Integer

        'Chunk retrieved body into acceptable block sizes for outlook...
        maxChunkSizeWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MaximumChunkSizeWanted", CStr(0)))
        ' MaximumChunkSize defaults to 1024 and serves both the chunking mode and the truncation
        ' mode.
        maxChunkSize = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MaximumChunkSize", CStr(1024)))

        multipleChunksWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "MultipleChunksWanted", CStr(0)))

        lastLineNumber = 82

        ' MultipleChunksWanted is checked first, so when both options are on, the body is split
        ' into chunks and never truncated.
        If multipleChunksWanted <> 0 Then

            'DIVIDE UP AND SEND THE MESSAGE IN CHUNKS
            'WORRY ABOUT NOT LETTING ONE RECORD BLOW UP.
            If maxChunkSize > 0 Then

                shrunkenBody = mailMessage.Body
                ' Integer division counts only full chunks: a 2500-character body with
                ' 1024-character chunks gives 2 full chunks.
                chunkCounter = Len(shrunkenBody) \ maxChunkSize

            Else

                'Something wrong in Initialization so just use basic send routine.
                shrunkenBody = mailMessage.Body
                ' Without a positive chunk size no chunk is sent: the whole body stays for the
                ' final send below.
                chunkCounter = 0

            End If

            'SEND EACH FULL CHUNK
            For i = 0 To chunkCounter - 1

                ' Chunk i covers characters i*size+1 through (i+1)*size: 1 to 1024, then 1025 to
                ' 2048. Each chunk goes out as a separate message with the same recipients and
                ' subject.
                mailMessage.Body = Mid(shrunkenBody, (i * maxChunkSize) + 1, maxChunkSize)
                lastLineNumber = 84
                mailClient.Send(mailMessage)

            Next i

            'determine if there are any leftover characters
            startingLoc = (chunkCounter * maxChunkSize) + 1
            ' The remainder, characters 2049 to 2500 in the example, becomes the body of the final
            ' send below. A body of an exact multiple of the chunk size leaves an empty final
            ' body. Attachments are added after the chunk sends, so only the final message carries
            ' them.
            mailMessage.Body = _
            Mid(shrunkenBody, startingLoc, Len(shrunkenBody) - startingLoc + 1)

        ElseIf maxChunkSizeWanted <> 0 Then

            'USER WANTS THEIR MESSAGE BODY TRUNCATED TO A GIVEN LENGHT:
            'JUST KEEP ONLY THE LENGTH DESIRED...

            shrunkenBody = Left(mailMessage.Body, maxChunkSize)
            mailMessage.Body = shrunkenBody

        End If

        lastLineNumber = 90

        'Now check if the attachments were desired at all

        If includeAttachments Then

            ' Attachments are enumerated through CRealAttachments on the raw item; the wrapper's
            ' Count only decides whether to start.
            If olSafeNewItem.Attachments.Count > 0 Then
                olApp = m_engine.olApp
                olItem = olSafeNewItem.item

                iRealAttachments = New CRealAttachments
                iRealAttachments.olApp = olApp

                lastLineNumber = 92
                chunkCounter = (iRealAttachments.Count(olItem))

                For i = 1 To chunkCounter

                    lastLineNumber = 94
                    olAttachment = iRealAttachments.OutlookAttachment(i)
                    fileName = olAttachment.FileName
                    'strip "' or " from filename.
                    fileName = CYSUtil.YSUtil_MakeValidFileName(fileName)
                    'store the attachment in the folder path
                    lastLineNumber = 96
                    ' NAMING CONVENTION:  FOLDER PATH > FILE NAME
                    olAttachment.SaveAsFile(CYSUtil.YSUtil_GetAppDataFolder & "\" & fileName)
                    olAttachment = Nothing
                    GC.Collect()
                    lastLineNumber = 98
                    ' The attachment is built from the saved path, so the file stays open until
                    ' ReleaseMail disposes the attachment.
                    mailAttachment = _
                    New System.Net.Mail.Attachment(CYSUtil.YSUtil_GetAppDataFolder & _
                    "\" & fileName)

                    lastLineNumber = 99
                    mailMessage.Attachments.Add(mailAttachment)
                    mailAttachment = Nothing

                Next i

            End If
        End If

        lastLineNumber = 100

        Me.WriteToLog("RedirectIt", "Sending email with subject: '" & olSafeNewItem.Subject & "', with from address: '" & mailMessage.From.Address & "'")

        mailClient.Send(mailMessage)
        Me.WriteToLog("RedirectIt", "Redirected email sent")
        ' Set only after the final send. An error in the mark-as-read or Sent Items steps that
        ' follow still returns 1 through the handler.
        numberOfSuccessfulSends = 1

        If markAsReadWanted Then
            unsafeMailItem.UnRead = False
            unsafeMailItem.Save()
        End If

        lastLineNumber = 102

        If saveInSentItems Then
            ' A copy of the original is moved to Sent Items; the original item stays in its
            ' folder.
            unsafeMailItem.Copy.Move(m_engine.olApp.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End If

        lastLineNumber = 104
        'IF WE MANAGE TO SURVIVE THIS FAR, WE ARE DONE!
        '----------------------------------------------

        'SECTION TO CLEAN UP...

        Call ReleaseMail(mailMessage, mailClient)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Return numberOfSuccessfulSends

ExceptionHandler:

        ' The wait cursor is reset and the mail released on the error path as well as on the
        ' normal path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Call ReleaseMail(mailMessage, mailClient)

        CYSUtil.YSUtil_MsgBox(
                    "Error occurred at line " & lastLineNumber & _
                "; Reason: " & Err.Description, MsgBoxStyle.OkOnly, "EmailRedirect.RedirectIt")

        Err.Clear()


        Return numberOfSuccessfulSends


    End Function
    ''' <summary>
    ''' Closes and deletes the attachment files saved for the message, so the next redirect can
    ''' save over them, then disposes the message and the client.
    ''' </summary>
    Private Sub ReleaseMail(ByRef mailMessage As System.Net.Mail.MailMessage, ByRef mailClient As System.Net.Mail.SmtpClient)
        If mailMessage IsNot Nothing Then
            For Each mailAttachment As System.Net.Mail.Attachment In mailMessage.Attachments
                ' Every attachment that RedirectIt adds is built from a file path, so
                ' ContentStream is a FileStream and its Name is the saved path. The attachment is
                ' disposed before File.Delete because its open stream holds the file.
                Dim savedFile As String = CType(mailAttachment.ContentStream, FileStream).Name
                mailAttachment.Dispose()
                File.Delete(savedFile)
            Next
            mailMessage.Dispose()
            mailMessage = Nothing
        End If
        If mailClient IsNot Nothing Then
            mailClient.Dispose()
            mailClient = Nothing
        End If
    End Sub

End Class
