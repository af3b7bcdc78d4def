' Stand-in for the Elneto interface engine's API assembly: the interfaces through which the
' engine, the host program inside Outlook, and its modules call each other. Types only.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine
    Public Enum ErrorCodes
        errorSuccess = 0
        errorNoFoldersRegistered = 1
    End Enum

    Public Class EventSelectors
        Public Enum EventSelectorType
            EventSelectorOlItemAdd = 1
        End Enum
    End Class

    ' What a module offers the engine.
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
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ' What the engine offers its modules.
    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Function YSSubscribeToMultipleItemEvents(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType, ByVal appTitle As String, ByVal section As String) As ErrorCodes
        Sub YSSendMessageToModule(ByVal target As String, ByVal message As String)
        Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal msg As String)
    End Interface
End Namespace

Namespace HookLibrary
    ' A hot key the engine hands to YSHotkeyAction.
    Public Class KeyStroke
    End Class
End Namespace
