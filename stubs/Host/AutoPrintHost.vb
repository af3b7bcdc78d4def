' Stand-in for the Elneto interface engine, the program inside Outlook that loads AutoPrint. It does
' the engine's part and no more: AutoPrintHost [Key=Value]... [Print:<file>]... [<mail.eml|.msg>]...
Imports System.Collections.Generic
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class Engine
    Implements IEngineAPI

    Public ReadOnly Property olApp As Outlook.Application = New Outlook.Application() Implements IEngineAPI.olApp
    ' The folders whose item-add events the module subscribed to.
    Public ReadOnly Property Subscribed As New List(Of Outlook.MAPIFolder)

    Public ReadOnly Property Inbox As Outlook.MAPIFolder
        Get
            Return olApp.Session.Store.FindFolder("\\Mailbox\Inbox")
        End Get
    End Property

    Public Function YSSubscribeToMultipleItemEvents(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType, ByVal appTitle As String, ByVal section As String) As ErrorCodes Implements IEngineAPI.YSSubscribeToMultipleItemEvents
        Subscribed.Clear()
        For i As Integer = 0 To CInt(GetSetting(appTitle, section, "FolderCount", "0")) - 1
            Try
                Subscribed.Add(olApp.Session.GetFolderFromID(GetSetting(appTitle, section, "FolderEntryId" & i, ""), GetSetting(appTitle, section, "FolderStoreId" & i, "")))
            Catch ex As Exception
                WriteToLog(theModule, "YSSubscribeToMultipleItemEvents", ex.Message)
            End Try
        Next
        Return If(Subscribed.Count = 0, ErrorCodes.errorNoFoldersRegistered, ErrorCodes.errorSuccess)
    End Function

    Public Sub YSSendMessageToModule(ByVal target As String, ByVal message As String) Implements IEngineAPI.YSSendMessageToModule
        Console.WriteLine(target & ": " & message)
    End Sub

    Public Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal msg As String) Implements IEngineAPI.WriteToLog
        Console.WriteLine(theModule.RegistryName & "." & functionName & ": " & msg)
    End Sub

    ' Puts a mail file into the Inbox as a new item, as Outlook does when mail arrives.
    Public Function Deliver(ByVal path As String) As Object
        Dim item As Object = olApp.CreateItem(Outlook.OlItemType.olMailItem)
        Dim mail As New Redemption.SafeMailItem()
        mail.Item = item
        mail.Import(path, If(path.EndsWith(".msg", StringComparison.OrdinalIgnoreCase), 3, 1024))
        Inbox.Items.Add(item)
        Return item
    End Function
End Class

Module AutoPrintHost
    <STAThread>
    Function Main(ByVal args As String()) As Integer
        Dim engine As New Engine()
        For Each arg As String In args
            Dim eq As Integer = arg.IndexOf("="c)
            If eq > 0 AndAlso Not arg.StartsWith("Print:") AndAlso Not IO.File.Exists(arg) Then SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "AutoPrint", arg.Substring(0, eq), arg.Substring(eq + 1))
        Next

        Dim theModule As IModuleAPI = CreateObject("CAutoPrint_NET.CAutoPrint")
        theModule.YSStartup(engine)
        theModule.YSExplorerOpen(New Outlook.Explorer())

        For Each arg As String In args
            If arg.StartsWith("Print:") OrElse Not IO.File.Exists(arg) Then Continue For
            Dim item As Object = engine.Deliver(arg)
            If engine.Subscribed.Contains(engine.Inbox) Then theModule.YSItemEvent(EventSelectors.EventSelectorType.EventSelectorOlItemAdd, item, False, engine.Inbox.EntryID, engine.Inbox.StoreID)
        Next
        For Each arg As String In args
            If arg.StartsWith("Print:") Then Console.WriteLine(theModule.YSSendMessage(arg))
        Next

        theModule.YSShutdown()
        Return 0
    End Function
End Module
