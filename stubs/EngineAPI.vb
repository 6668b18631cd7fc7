' Stand-in for the API of the Outlook engine that loads modules (ElnetoInterfaceEngine and its
' HookLibrary), which can't be had here: the interfaces a module and the engine meet through.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace HookLibrary

    ''' <summary>A hot key pressed in Outlook; the module reads none of it.</summary>
    Public Class KeyStroke
    End Class

End Namespace

Namespace ElnetoInterfaceEngine

    Public Class EventSelectors
        Public Enum EventSelectorType
            Ysi_MultipleItemEvents = 1
        End Enum
    End Class

    ''' <summary>What the engine calls on a module.</summary>
    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean,
                             ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ''' <summary>What a module calls on the engine.</summary>
    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Sub WriteToLog(ByVal theModule As Object, ByVal functionName As String, ByVal msg As String)
        Function YSSubscribeToMultipleItemEvents(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType,
                                                 ByVal appTitle As String, ByVal section As String) As Integer
        Function YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                     ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String,
                                     ByVal toolbarName As String) As Integer
        Function YSAddButtonInspector(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                      ByVal beginGroup As Boolean, ByVal inspector As Outlook.Inspector, ByVal tag As String,
                                      ByVal toolbarName As String) As Integer
        Function YSAddMenuInspector(ByVal theModule As IModuleAPI, ByVal id As Integer, ByVal faceId As Integer, ByVal caption As String,
                                    ByVal menuName As String, ByVal inspector As Outlook.Inspector, ByVal tag As String,
                                    ByVal before As String, ByVal shortcut As String) As Integer
        Function YSDeleteFromOutlookFolder(ByVal folderType As Outlook.OlDefaultFolders, ByVal subject As String) As Integer
    End Interface

End Namespace
