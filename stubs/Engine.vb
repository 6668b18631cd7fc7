' Stand-in for the Outlook engine that loads modules, which can't be had here: a plain engine on
' the Outlook stand-in. It keeps the log lines, subscribes modules to the new mail of their
' watched folders, and keeps the buttons and menu items that modules add so that a host can
' click them.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    Public Class Engine
        Implements IEngineAPI

        Private ReadOnly m_olApp As Outlook.Application
        ''' <summary>Every log line and every button or menu item added, in order.</summary>
        Public ReadOnly Lines As New List(Of String)
        Private ReadOnly m_buttons As New Dictionary(Of Integer, IModuleAPI)
        Private ReadOnly m_menus As New Dictionary(Of Integer, IModuleAPI)

        Public Sub New(olApp As Outlook.Application)
            m_olApp = olApp
        End Sub

        Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
            Get
                Return m_olApp
            End Get
        End Property

        Public Sub WriteToLog(ByVal theModule As Object, ByVal functionName As String, ByVal msg As String) Implements IEngineAPI.WriteToLog
            Lines.Add(functionName & ": " & msg)
        End Sub

        ''' <summary>
        ''' Watches the folders named by FolderCount, FolderEntryId1.. and FolderStoreId1.. in the
        ''' module's settings; new mail in any of them goes to the module's YSItemEvent. Returns
        ''' -2 when a folder is no longer there, else the number of folders watched.
        ''' </summary>
        Public Function YSSubscribeToMultipleItemEvents(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType,
                                                        ByVal appTitle As String, ByVal section As String) As Integer Implements IEngineAPI.YSSubscribeToMultipleItemEvents
            Dim count As Integer = CInt(GetSetting(appTitle, section, "FolderCount", "0"))
            For i = 1 To count
                Dim folder As Outlook.MAPIFolder = m_olApp.Session.GetFolderFromID(
                    GetSetting(appTitle, section, "FolderEntryId" & i), GetSetting(appTitle, section, "FolderStoreId" & i))
                If folder Is Nothing Then Return -2
                AddHandler folder.Items.ItemAdd,
                    Sub(item As Object)
                        Dim kind As EventSelectors.EventSelectorType = selector
                        theModule.YSItemEvent(kind, item, False, folder.EntryID, folder.StoreID)
                    End Sub
            Next
            Return count
        End Function

        Public Function YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                            ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String,
                                            ByVal toolbarName As String) As Integer Implements IEngineAPI.YSAddButtonExplorer
            m_buttons(id) = theModule
            Lines.Add("explorer button " & id & ": " & caption)
            Return id
        End Function

        Public Function YSAddButtonInspector(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                             ByVal beginGroup As Boolean, ByVal inspector As Outlook.Inspector, ByVal tag As String,
                                             ByVal toolbarName As String) As Integer Implements IEngineAPI.YSAddButtonInspector
            m_buttons(id) = theModule
            Lines.Add("inspector button " & id & ": " & caption)
            Return id
        End Function

        Public Function YSAddMenuInspector(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                           ByVal menuName As String, ByVal inspector As Outlook.Inspector, ByVal tag As String,
                                           ByVal before As String, ByVal shortcut As String) As Integer Implements IEngineAPI.YSAddMenuInspector
            m_menus(id) = theModule
            Lines.Add("inspector menu " & id & ": " & menuName & " > " & caption)
            Return id
        End Function

        ''' <summary>Removes for good every item of that default folder with that subject.</summary>
        Public Function YSDeleteFromOutlookFolder(ByVal folderType As Outlook.OlDefaultFolders, ByVal subject As String) As Integer Implements IEngineAPI.YSDeleteFromOutlookFolder
            Dim items As Outlook.Items = m_olApp.Session.GetDefaultFolder(folderType).Items
            Dim removed As Integer
            For i = items.Count To 1 Step -1
                If items(i).Subject = subject Then
                    items.Remove(items(i))
                    removed += 1
                End If
            Next
            Return removed
        End Function

        ''' <summary>The host clicks a button a module added; False when no module added it.</summary>
        Public Function Click(id As Integer) As Boolean
            If Not m_buttons.ContainsKey(id) Then Return False
            m_buttons(id).YSButtonAction(id, False)
            Return True
        End Function

        ''' <summary>The host clicks a menu item a module added; False when no module added it.</summary>
        Public Function ClickMenu(id As Integer) As Boolean
            If Not m_menus.ContainsKey(id) Then Return False
            m_menus(id).YSMenuAction(id, False)
            Return True
        End Function
    End Class

End Namespace
