' Runs the auto-print module as a plug-in that a host engine drives through the module interface:
' YSStartup, then YSExplorerOpen, then item events and messages, and finally YSShutdown. When a
' mail item is added to a registered folder, YSItemEvent checks its entry ID against those already
' seen. Print then resolves the item to a Redemption RDOMail through FetchRDOMail and runs a
' CPrintItem job on a worker thread, while the calling thread keeps pumping messages. After the
' job, the item's category and read state are set from registry settings. YSSendMessage sends a
' PDF named in a "Print:" message through the same job path. Every setting sits under the app
' title and the m_section registry section, and the shared RDO session created in YSExplorerOpen
' must exist before folders are checked or anything is printed.
Option Compare Text

Imports HookLibrary
Imports AutoPrint.AutoPrintShared
Imports ElnetoShared
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The ProgId is the COM name under which this class is registered for creation by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("CAutoPrint_NET.CAutoPrint")> _
Public Class CAutoPrint
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Returned as the Key text and saved as the "AddInId" setting on every startup.
    ''' </summary>
    Private Const m_addInId As Integer = 6
    ''' <summary>
    ''' The registry section used by every GetSetting and SaveSetting call. It is also passed to
    ''' event subscription and language loading, and it begins the text hashed into each item's
    ''' status GUID.
    ''' </summary>
    Private Const m_section As String = "AutoPrint"
    Private Const m_friendlyName As String = "Auto Print"
    Dim WithEvents _ProcessPrint As CPrintItem

    ''' <summary>
    ''' Mirrors the layout of the Win32 SHELLEXECUTEINFO structure, with handle and pointer members
    ''' held as 32-bit integers.
    ''' </summary>
    Private Structure SHELLEXECUTEINFO
        Dim cbSize As Integer
        Dim fMask As Integer
        Dim hWnd As Integer
        Dim lpVerb As String
        Dim lpFile As String
        Dim lpParameters As String
        Dim lpDirectory As String
        Dim nShow As Integer
        Dim hInstApp As Integer
        Dim lpIDList As Integer
        Dim lpClass As String
        Dim hkeyClass As Integer
        Dim dwHotKey As Integer
        Dim hIcon As Integer
        Dim hProcess As Integer
    End Structure

    Private Const HKEY_CURRENT_USER As Integer = &H80000001

    Private Const WM_CLOSE As Integer = &H10
    Private Declare Function GetTickCount Lib "kernel32" () As Int32
    Private Const SEE_MASK_INVOKEIDLIST As Integer = &HC
    Private Const SEE_MASK_NOCLOSEPROCESS As Integer = &H40
    Private Const SEE_MASK_FLAG_DDEWAIT As Integer = &H100
    Private Const SEE_MASK_FLAG_NO_UI As Integer = &H400

    ''' <summary>
    ''' The SE_ERR_ values and ERROR_BAD_FORMAT are ShellExecute return codes that GetFileError
    ''' turns into text. ShellExecute returns a value above 32 when it succeeds.
    ''' </summary>
    Private Const SE_ERR_FNF As Integer = 2   ' File not found
    Private Const SE_ERR_PNF As Integer = 3   ' Path not found
    Private Const SE_ERR_ACCESSDENIED As Integer = 5   ' Access denied
    Private Const SE_ERR_OOM As Integer = 8   ' Out of memory
    Private Const SE_ERR_DLLNOTFOUND As Integer = 32   ' Dynalink not found
    Private Const SE_ERR_SHARE As Integer = 26  ' {{ not documented in win32 docs }}
    Private Const SE_ERR_ASSOCINCOMPLETE As Integer = 27  ' {{ not documented in win32 docs }}
    ' {{ Seems to have disappeared from latest headers }}
    Private Const SE_ERR_DDETIMEOUT As Integer = 28
    Private Const SE_ERR_DDEFAIL As Integer = 29
    Private Const SE_ERR_DDEBUSY As Integer = 30
    Private Const SE_ERR_NOASSOC As Integer = 31
    Private Const ERROR_BAD_FORMAT As Integer = 11
    ''' <summary>
    ''' Bound to the ANSI entry point, so the string arguments are marshalled as ANSI text.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Const MAPI_TO As Integer = &H1
    ''' <summary>
    ''' Created once in YSStartup. Its DocumentCompleted handler prints the pages queued in
    ''' m_colIEPrint.
    ''' </summary>
    Public WithEvents m_ie As WebBrowser
    ''' <summary>
    ''' Each path in this list is deleted with Kill during YSShutdown.
    ''' </summary>
    Private m_dictPrinted As Collections.ObjectModel.Collection(Of String)
    ''' <summary>
    ''' A FIFO queue of documents for m_ie. The head entry is the page being loaded or printed, and
    ''' it is removed once printed.
    ''' </summary>
    Private m_colIEPrint As Collections.ObjectModel.Collection(Of String)

    ''' <summary>
    ''' Entry IDs recorded by IsAlreadyPrinted. The list only grows while the module runs and is
    ''' dropped at shutdown.
    ''' </summary>
    Private m_listOfAlreadyPrinted As Collections.ObjectModel.Collection(Of String)
    Private m_printPDF As Object
    ''' <summary>
    ''' The "Print Attachments" registry value found when the explorer opened. YSShutdown writes it
    ''' back.
    ''' </summary>
    Private m_savedRegistryKey As Integer
    ''' <summary>
    ''' Filled by YSUtil_LoadLanguageStrings in YSExplorerOpen, then handed to each print job and to
    ''' help lookups.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)
    ' One session for every instance: CheckFolders checks the folders through a New CAutoPrint.
    Private Shared m_rdoSession As Redemption.RDOSession

    Private Sub Terminate()
    End Sub

    Public ReadOnly Property Key() As String Implements ElnetoInterfaceEngine.IModuleAPI.Key
        Get
            ' Gives the numeric id as text, "6".
            Return CStr(m_addInId)
        End Get
    End Property

    Public ReadOnly Property RegistryName() As String Implements ElnetoInterfaceEngine.IModuleAPI.RegistryName
        Get
            Return m_section
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String Implements ElnetoInterfaceEngine.IModuleAPI.FriendlyName
        Get
            Return m_friendlyName
        End Get
    End Property

    Public ReadOnly Property User() As String Implements ElnetoInterfaceEngine.IModuleAPI.User
        Get
            ' The user name comes from the volume license data, not from Windows or Outlook.
            Return CYSUtil.YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Public ReadOnly Property Version() As String Implements ElnetoInterfaceEngine.IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Sets up the collections and the browser only while the shared engine is still unset, so
    ''' later calls keep the first engine and collections. The lineNumber values are breadcrumbs
    ''' that the error handler reports.
    ''' </summary>
    Public Function YSStartup(ByRef Engine As Object) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSStartup
        On Error GoTo ErrorHandler
        Dim lineNumber As Integer
        If GlobalShared.m_engine Is Nothing Then
            lineNumber = 2
            m_dictPrinted = New Collections.ObjectModel.Collection(Of String)

            lineNumber = 4
            m_colIEPrint = New Collections.ObjectModel.Collection(Of String)

            lineNumber = 6
            m_listOfAlreadyPrinted = New Collections.ObjectModel.Collection(Of String)

            lineNumber = 8
            m_ie = New WebBrowser

            lineNumber = 12
            ' The engine is stored last. If an earlier step fails, the handler runs, the engine
            ' stays Nothing, and the next call repeats the setup.
            GlobalShared.m_engine = Engine
        End If
        lineNumber = 16
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "AddInId", CStr(m_addInId))
        ' The thread is started but never joined, so YSStartup returns before
        ' GlobalShared.m_WordSetting may be filled.
        Dim workerThread As Thread = New Thread(AddressOf DoWordStartUp)
        workerThread.Start()
        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, vbOKOnly, "AutoPrint.Startup")
        Err.Clear()
        Exit Function
    End Function
    ''' <summary>
    ''' Restores the registry value changed at explorer open, deletes the temporary files and
    ''' releases the module state. MAPI cleanup and the release of the shared session run even when
    ''' the engine was already Nothing.
    ''' </summary>
    Public Function YSShutdown() As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSShutdown
        On Error GoTo ErrorHandler
        If Not GlobalShared.m_engine Is Nothing Then
            WriteToLog("Shutdown", "AutoPrint is stopping")

            With GlobalShared.m_engine.olApp
                ' AdjustRegistryKey writes the saved value only when it differs from the current
                ' one. Only the first two characters of the version string are used to pick the
                ' Office key.
                Call AdjustRegistryKey(GlobalShared.m_engine.olApp.Version, m_savedRegistryKey)

            End With
            Dim count As Integer
            ' A failing Kill jumps to the error handler, which leaves the remaining files and the
            ' fields below untouched.
            For count = 0 To m_dictPrinted.Count - 1
                Kill(m_dictPrinted.Item(count))
            Next
            m_listOfAlreadyPrinted = Nothing
            m_colIEPrint = Nothing
            m_ie = Nothing
            m_dictPrinted = Nothing
            GlobalShared.m_engine = Nothing
        End If
        Dim msUtil As Redemption.MAPIUtils
        ' A MAPIUtils object is created by its ProgId and Cleanup is called on it before the
        ' shared RDO session is dropped.
        msUtil = CreateObject("SSOutlook.SSMAPIUtils")
        msUtil.Cleanup()
        msUtil = Nothing
        m_rdoSession = Nothing
        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, , "AutoPrint.YSShutdown")
    End Function
    ''' <summary>
    ''' Handles messages of the form "Print:&lt;path&gt;" by printing that file as a PDF job, then
    ''' returns "True" or "False" from the job's success flag. Any other message returns "noerror".
    ''' The error path shows a box and still returns "noerror", because that value is set first.
    ''' </summary>
    Public Function YSSendMessage(ByRef theMessage As String) As String Implements ElnetoInterfaceEngine.IModuleAPI.YSSendMessage
        Dim thePDF As String

        Dim opts As CPrintItem.Options = New CPrintItem.Options()
        On Error GoTo ErrorHandler
        ' This default is the reply for messages that are not print requests and for the error
        ' path.
        YSSendMessage = "noerror"

        WriteToLog("YSSendMessage", "SAPDF sent print request: " & theMessage)

        If theMessage.StartsWith("Print:") Then

            ' "Print:" is six characters long. For example, "Print:report.pdf" gives "report.pdf".
            thePDF = theMessage.Substring(6)

            ' A missing Outlook application is only logged, and the job still starts.
            If GlobalShared.m_engine.olApp Is Nothing Then
                WriteToLog("YSSendMessage", "Error occurred (B): olApp is Nothing")

            End If

            ' These options are fixed: the email plus every attachment, whatever the registry
            ' settings that Print reads say.
            opts.WhatToPrintEmailWanted = True
            opts.WhatToPrintAttachmentsFilter = "*.*"
            opts.WhatToPrintAttachmentsWanted = True


            ' _ProcessPrint holds the latest job. Both Print and YSSendMessage replace it when
            ' they start, so each waits for and reads its own job.
            _ProcessPrint = New CPrintItem()
            Dim job As CPrintItem = _ProcessPrint

            _ProcessPrint.ProcessInfo.RdoSession = m_rdoSession
            _ProcessPrint.ProcessInfo.Engine = GlobalShared.m_engine
            _ProcessPrint.ProcessInfo.LangStrings = m_langStrings
            _ProcessPrint.ProcessInfo.TheOptions = opts
            ' PrintPDF = True makes DoWork call job.PrintPDF and store its result in
            ' ProcessInfo.success. No RDOMail or olApp is set for this kind of job.
            _ProcessPrint.ProcessInfo.PrintPDF = True
            _ProcessPrint.ProcessInfo.PrintFileName = thePDF
            Dim workerThread = New Thread(AddressOf DoWork)
            ' The job object is passed as the thread argument, so DoWork works on this job even if
            ' _ProcessPrint is replaced while it runs.
            workerThread.Start(job)

            ' This blocks the caller until the worker has printed. DoEvents keeps the calling
            ' thread's message loop running while the worker prints.
            While workerThread.IsAlive
                Application.DoEvents()
                Thread.Sleep(100)
            End While

            WriteToLog("YSSendMessage", "Printing: " & thePDF)
            job.Dispose()

            ' The result comes from the job's own ProcessInfo, which DoWork filled on the worker
            ' thread.
            If job.ProcessInfo.success Then
                WriteToLog("YSSendMessage", "Successfully printed: " & thePDF)
                Return "True"
            Else
                WriteToLog("YSSendMessage", "Failed to print: " & thePDF)
                Return "False"
            End If
        End If

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.SendMessage")

    End Function
    ''' <summary>
    ''' The order matters. Language strings are loaded first. The RDO session is bound to Outlook's
    ''' MAPI logon next, because CheckFolders needs it. Then ItemAdd events are subscribed for the
    ''' registered folders, and finally the attachment-printing registry value is saved and set to
    ''' 0.
    ''' </summary>
    Public Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerOpen
        'called when a new explorer window is opened
        'all initializations that require an explorer should be done here
        On Error GoTo ErrorHandler
        Dim namespc As Outlook.NameSpace
        Dim olApp As Outlook.Application
        Dim result As Integer

        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_section)

        olApp = GlobalShared.m_engine.olApp

        namespc = olApp.GetNamespace("MAPI")


        ' Each explorer open replaces the shared session. Assigning MAPIOBJECT makes it reuse
        ' Outlook's existing MAPI session instead of logging on separately.
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        m_rdoSession.MAPIOBJECT = namespc.MAPIOBJECT
        CheckFolders()

        result = GlobalShared.m_engine.YSSubscribeToMultipleItemEvents(Me, ElnetoInterfaceEngine.EventSelectors.EventSelectorType.EventSelectorOlItemAdd, CYSUtil.YSUtil_GetAppTitle(), m_section)
        ' When the engine reports that no folders are registered, FolderCount is reset to "0", so
        ' the next CheckFolders loop runs no times.
        If result = ElnetoInterfaceEngine.ErrorCodes.errorNoFoldersRegistered Then
            SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderCount", "0")

            Dim theHelp As String
            theHelp = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, "172")
        End If
        olApp = GlobalShared.m_engine.olApp
        ' Passing 0 turns off Outlook's own attachment printing and returns the earlier value. For
        ' example, if the value was 1, it becomes 0 and 1 is kept in m_savedRegistryKey for
        ' YSShutdown to restore.
        m_savedRegistryKey = AdjustRegistryKey(olApp.Version, 0)
        olApp = Nothing
        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.YSExplorerOpen")
        Exit Function
    End Function
    ''' <summary>
    ''' Walks the registry entries FolderName0 through FolderName(count-1) and skips any entry
    ''' without a name or an entry ID. Each folder that has a full path is checked against the live
    ''' store, and corrected entry and store IDs are written back under the same index.
    ''' </summary>
    Private Sub CheckFolders()
        On Error GoTo ErrorHandler

        Dim i As Integer
        ' GetSetting returns text that is converted to an Integer here. The default "0" makes the
        ' loop run no times.
        Dim folderCount As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderCount", "0")

        For i = 0 To folderCount - 1
            Dim folderName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderName" & i, "Not Found")
            If folderName = "Not Found" Then
                Continue For
            End If
            Dim folderEntryId As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderEntryId" & i, "Not Found")
            Dim folderStoreId As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderStoreId" & i, "Not Found")
            Dim folderFullPath As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderFullPath" & i, "Not Found")

            If folderEntryId = "Not Found" Then
                Continue For
            End If
            Dim myFolder As CFolder = New CFolder
            myFolder.Name = folderName
            myFolder.EntryId = folderEntryId
            myFolder.StoreId = folderStoreId
            If Not folderFullPath = "Not Found" Then
                Dim fixit As Boolean = False
                ' The new instance works because m_rdoSession is Shared, so CheckAndFixFolder sees
                ' the session that YSExplorerOpen created.
                Dim ch As CAutoPrint = New CAutoPrint

                ch.CheckAndFixFolder(myFolder, fixit, folderFullPath)

                ' Only the IDs are rewritten. The stored name and full path stay as they were.
                If fixit Then
                    SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderEntryId" & i, myFolder.EntryId)
                    SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FolderStoreId" & i, myFolder.StoreId)

                End If

            End If
            myFolder = Nothing
        Next
        Exit Sub
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.CheckFolders")
    End Sub
    Public Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerClose

    End Function
    Public Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerActivate

    End Function
    Public Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSExplorerDeactivate

    End Function
    Private Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer

    End Function
    Public Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorOpen

    End Function
    Public Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorClose

    End Function
    Public Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorActivate

    End Function
    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSInspectorDeactivate

    End Function

    Private Function IModuleAPI_YSExplorerMenuAction(ByRef menuId As Integer) As Integer

    End Function
    Public Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSButtonAction

    End Function
    Public Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSMenuAction

    End Function
    Public Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSHotkeyAction

    End Function
    ''' <summary>
    ''' Acts only on ItemAdd events. It posts Processing status to the engine queue, skips
    ''' StorageItems and entry IDs seen before, prints, and then sets the category and read state
    ''' from the outcome. Done and Ready are posted at the end, or Error and Ready from the handler.
    ''' </summary>
    Public Function YSItemEvent(ByRef EventSelector As ElnetoInterfaceEngine.EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements ElnetoInterfaceEngine.IModuleAPI.YSItemEvent

        Dim pgmId As String = String.Empty
        On Error GoTo errHandler
        Dim itemGuid As Guid
        If EventSelector = ElnetoInterfaceEngine.EventSelectors.EventSelectorType.EventSelectorOlItemAdd Then
            Dim item_type As String = CYSUtil.OutlookTypeName(item)
            If item_type = "MailItem" Then
                ' The GUID is an MD5 of section, folder ID, subject, received time and entry ID,
                ' so the same mail in the same folder gives the same GUID each time. Non-mail
                ' items leave out the received time.
                itemGuid = CYSUtil.YSUtil_GetMD5FromStringConvertToGUID(CStr(m_section + folderEntryId + item.subject + item.ReceivedTime.ToString + item.EntryId))

                ' Mail items are reported as Busy while they are handled. Every other type is
                ' reported as Ready at once.
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Processing; " & itemGuid.ToString)
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Busy")
            Else
                itemGuid = CYSUtil.YSUtil_GetMD5FromStringConvertToGUID(CStr(m_section + folderEntryId + item.subject + item.EntryId))

                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Processing; " & itemGuid.ToString)
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Ready")
            End If
            WriteToLog("YSItemEvent", "Processing Print Request For Item with subject " & item.Subject)
            ' The default is "True". When the setting is "False", the item gets only the
            ' Processing, Done and Ready status messages.
            Dim bIsIncomingEmail As Boolean = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "AutomaticallyPrintIncomingEmailWanted", "True"))

            If bIsIncomingEmail Then

                Dim entryId As String
                If item_type = "StorageItem" Then
                    GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Error; " & itemGuid.ToString & "; Not Support type: StorageItem ")
                    GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Ready")
                    'AutoPrint can't support StorageItem, so return 
                    Exit Function

                End If
                entryId = item.EntryId

                ' The check also records the ID. The first event for an entry ID prints, and later
                ' events for that ID only log. An empty ID is never recorded, so it prints every
                ' time.
                Dim bHasBeenPrinted As Boolean = IsAlreadyPrinted(entryId)

                If bHasBeenPrinted Then

                    WriteToLog("YSItemEvent", "This email has already been printed: " & item.Subject)
                Else
                    Dim olApplication As Outlook.Application = GlobalShared.m_engine.olApp
                    If GlobalShared.m_engine.olApp Is Nothing Then
                        WriteToLog("YSItemEvent", "Error occurred (C): olApp is Nothing")

                    End If

                    Dim success As Boolean = False


                    Dim HasBeenPrinted As Boolean = False
                    ' Print blocks until its worker thread ends. A True result with HasBeenPrinted
                    ' still False means the job ran but the item did not pass the filters.
                    success = Print(item, HasBeenPrinted)

                    WriteToLog("YSItemEvent", "Successfully printed " & CYSUtil.OutlookTypeName(item) & ": " & CStr(success))


                    If success = True And HasBeenPrinted Then


                        Dim itemUnk As Object = Nothing

                        On Error Resume Next
                        ' The item is opened again by entry ID after printing. Errors are
                        ' suppressed, so a failed lookup just leaves itemUnk as Nothing.
                        itemUnk = olApplication.Session.GetItemFromID(entryId)
                        On Error GoTo errHandler
                        If itemUnk Is Nothing Then
                            'Can't seem to find the item right away after printing
                            WriteToLog("YSItemEvent", "Could not re-open item by EntryID; skipping category/read update")
                        Else

                            Dim printSuccessCategory As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintSuccessCategory", "(none)")
                            WriteToLog("YSItemEvent", "MarkEmailCategoryValue: " & printSuccessCategory)
                            ' An empty value or "(none)" turns off success marking. Otherwise the
                            ' category replaces the whole Categories string unless it already
                            ' appears in it as a substring.
                            If Not (printSuccessCategory = vbNullString Or printSuccessCategory = "(none)") Then
                                If Not (itemUnk.Categories & "").Contains(printSuccessCategory) Then
                                    itemUnk.Categories = printSuccessCategory
                                    itemUnk.Save()
                                Else
                                    WriteToLog("PrintNow", "Category found : " & printSuccessCategory)
                                End If
                            End If
                            WriteToLog("YSItemEvent", "Checking 'mark email as read'")
                            ' The stored text is converted to an Integer. Any nonzero value, with
                            ' "1" as the default, marks the item read, and 0 marks it unread.
                            Dim markAsReadWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "MarkAsReadWanted", "1")
                            WriteToLog("YSItemEvent", "MarkAsReadWanted: " & CStr(markAsReadWanted))
                            ' The read state is changed only for items that do not request a read
                            ' receipt.
                            If itemUnk.ReadReceiptRequested = False Then
                                If markAsReadWanted Then
                                    WriteToLog("YSItemEvent", "Setting email to 'Read'")
                                    itemUnk.UnRead = False
                                    itemUnk.Save()

                                Else
                                    WriteToLog("YSItemEvent", "Setting email to 'Unread'")
                                    itemUnk.UnRead = True
                                    itemUnk.Save()
                                End If
                            End If
                            CYSUtil.YSUtil_DestroyComObject(itemUnk)
                        End If

                    ElseIf Not success Then
                        ' On failure, the failure category follows the same "(none)" and substring
                        ' rules, and a read item is set back to Unread so it stands out.
                        Dim markEmailCateg As String
                        Dim itemUnk As Object = Nothing

                        On Error Resume Next
                        itemUnk = olApplication.Session.GetItemFromID(entryId)
                        On Error GoTo errHandler
                        ' When the item cannot be opened again by its ID, the item at hand is marked.
                        If itemUnk Is Nothing Then itemUnk = item
                        markEmailCateg = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintFailureCategory", "(none)")
                        If markEmailCateg = vbNullString Then

                        Else
                            If markEmailCateg = "(none)" Then
                            Else
                                If (itemUnk.Categories & "").Contains(markEmailCateg) Then
                                    WriteToLog("PrintNow", "Category found : " & markEmailCateg)
                                Else
                                    itemUnk.Categories = markEmailCateg
                                    itemUnk.Save()
                                End If
                            End If
                        End If
                        WriteToLog("YSItemEvent", "MarkEmailCategoryValue: " & markEmailCateg)


                        ' Late binding matches member names without regard to case, so "unread"
                        ' reaches the UnRead property.
                        If itemUnk.unread = False Then
                            WriteToLog("YSItemEvent", "Failed to print so setting email to 'Unread'")
                            itemUnk.UnRead = True
                            itemUnk.Save()
                        End If
                        CYSUtil.YSUtil_DestroyComObject(itemUnk)
                        itemUnk = Nothing
                    ElseIf success And Not HasBeenPrinted Then
                        WriteToLog("YSItemEvent", "Email did not pass filters")
                    End If
                    olApplication = Nothing
                    ' The incoming item is released only on this path, after a print attempt.
                    ' Skipped and duplicate items are not released here.
                    CYSUtil.YSUtil_DestroyComObject(item)
                    item = Nothing
                End If
            End If
            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Done; " & itemGuid.ToString & "; Complete")
            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Ready")

        End If

        Exit Function
errHandler:
        ' If the error happens before the hash is built, itemGuid is still the empty GUID in these
        ' messages.
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Error; " & itemGuid.ToString & "; Error " & Err.Description)
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrint; Status:Ready")
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AutoPrint.YSItemEvent")
        CYSUtil.YSUtil_DestroyComObject(item)
        Exit Function
    End Function

    ''' <summary>
    ''' Opens HKCU\Software\Microsoft\Office\&lt;major&gt;.0\Outlook\Printing and returns the
    ''' current "Print Attachments" value, writing newValue first when it differs. For example,
    ''' version "16.0.5000.1000" gives "16" and so the key under "16.0". The t values are
    ''' breadcrumbs for the error message.
    ''' </summary>
    Private Function AdjustRegistryKey(ByRef olVersion As String, ByRef newValue As Integer) As Integer
        On Error GoTo ErrorHandler
        Dim currentValue As Integer
        Dim oReg As CRegistry
        Dim t As Integer
        Dim R As Integer
        Dim olVer As String
        t = 2
        oReg = New CRegistry
        t = 6
        olVer = Left(olVersion, 2)
        R = oReg.OpenKey("Software\Microsoft\Office\" & olVer & ".0\Outlook\Printing", Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        If R = 0 Then
            t = 8
            ' 0 is passed as the fallback, and the same 0 is what the function returns when the
            ' key does not open, because currentValue is never set.
            currentValue = oReg.GetLong("Print Attachments", 0)
            ' A new value is written only when it differs from the current "Print Attachments" value.
            ' The old value is returned, or 0 when the key cannot be opened.
            If currentValue <> newValue Then
                t = 10
                R = oReg.PutLong("Print Attachments", newValue)
            End If
        End If
        t = 12
        ' CloseKey is called whether or not OpenKey succeeded.
        oReg.CloseKey()
        oReg = Nothing
        AdjustRegistryKey = currentValue
        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & t & ".  Reason: " & Err.Description, , "AutoPrint.AdjustRegistryKey")
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Waits 200 ms, then PauseForSeconds × 5 more steps of 200 ms, pumping messages at each step.
    ''' For example, "3" gives 15 steps, about 3.2 seconds in all.
    ''' </summary>
    Private Sub Pause()
        Dim i As Integer
        Dim seconds As Integer
        i = 0
        Thread.Sleep(200)
        seconds = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PauseForSeconds", "0"))

        Application.DoEvents()
        i = seconds * 5
        ' The loop treats any nonzero count as true and counts down to 0.
        Do While i
            Thread.Sleep(200)
            Application.DoEvents()

            i = i - 1
        Loop
    End Sub
    ''' <summary>
    ''' Uses Sender.SMTPAddress when a Sender exists and gives a non-empty address, and otherwise
    ''' falls back to SenderEmailAddress. An error before the result is assigned returns Nothing.
    ''' </summary>
    Private Function FetchSenderSMTPAddress(ByVal safeItem As Object) As String
        On Error GoTo errHandler

        Dim theEmailAddress As String = ""
        If (Not safeItem.Sender Is Nothing) Then
            theEmailAddress = safeItem.Sender.SMTPAddress
        End If
        WriteToLog("FetchSenderSMTPAddress", "SafeSender's SMTP Address: " & theEmailAddress)
        If theEmailAddress = "" Then
            theEmailAddress = safeItem.SenderEmailAddress
        End If
        FetchSenderSMTPAddress = theEmailAddress
        WriteToLog("FetchSenderSMTPAddress", "Sender's SMTP Address: " & theEmailAddress)

        Exit Function
errHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.FetchSenderSMTPAddress")
        Exit Function
    End Function

    ''' <summary>
    ''' Drains m_colIEPrint one document per completed load: it prints the page just loaded, removes
    ''' the head entry, and navigates to the next one if any remain. The numbered labels let Erl
    ''' report which step failed.
    ''' </summary>
    Private Sub m_ie_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles m_ie.DocumentCompleted
        On Error GoTo errHandler
        WriteToLog("DocumentComplete", "URL: " & e.Url.ToString)
        ' A load that completes while the queue is empty prints nothing.
        If Me.m_colIEPrint.Count > 0 Then
5:          m_ie.Print()

            WriteToLog("DocumentComplete", "Successfully printed HTML attachment")
10:         m_colIEPrint.RemoveAt(0)
20:         If Me.m_colIEPrint.Count > 0 Then
21:             m_ie.Navigate(New Uri(m_colIEPrint(0)))
            End If
        End If

        Exit Sub
errHandler:
        ' Erl gives the last numbered label reached in this method, or 0 if none was reached.
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & Erl() & ".  Reason: " & Err.Description, vbOKOnly, "AutoPrint.DocumentComplete")
    End Sub

    ''' <summary>
    ''' Spins while pumping messages until the given document reports a readyState of "complete",
    ''' or, with no document, until the print queue is empty. It stops once more than five seconds
    ''' have passed. Read errors are ignored, so such a wait ends only at the timeout.
    ''' </summary>
    Private Sub WaitForHTMLReadyStateComplete(Optional ByRef ieDocument As Object = Nothing)
        On Error Resume Next

        Const maxSecondsToGo As Integer = 5
        Dim timeNow As Date = Now
        Dim IsDoingComplete As Boolean = True
        While IsDoingComplete
            If ieDocument IsNot Nothing Then
                If (ieDocument.ReadyState = "complete") Then
                    IsDoingComplete = False
                End If
            Else
                If (Me.m_colIEPrint.Count = 0) Then
                    IsDoingComplete = False
                End If
            End If
            If IsDoingComplete Then
                Dim secs As Integer = DateDiff(DateInterval.Second, timeNow, Now)
                If (secs > maxSecondsToGo) Then
                    IsDoingComplete = False
                End If
            End If
            Application.DoEvents()
        End While

    End Sub

    ''' <summary>
    ''' Returns the text after the last dot. For example, "report.final.pdf" gives "pdf", and a name
    ''' with no dot gives InStrRev 0, so the whole name comes back.
    ''' </summary>
    Private Function GetFileExt(ByRef FileName As String) As String
        Dim pos As Short
        pos = InStrRev(FileName, ".")
        GetFileExt = Mid(FileName, pos + 1)
    End Function
    ''' <summary>
    ''' Maps a ShellExecute return code to a message. An unlisted code gives "Unknown error: " plus
    ''' the number, for example "Unknown error: 99".
    ''' </summary>
    Private Function GetFileError(ByRef result As Integer)
        Dim msg As String
        Select Case result
            Case SE_ERR_FNF
                msg = "File not found"
            Case SE_ERR_PNF
                msg = "Path not found"
            Case SE_ERR_ACCESSDENIED
                msg = "Access Denied"
            Case SE_ERR_OOM
                msg = "Out of memory"
            Case SE_ERR_DLLNOTFOUND '32
                msg = "DLL not found"
            Case SE_ERR_SHARE '26
                msg = "A sharing violation occurred"
            Case SE_ERR_ASSOCINCOMPLETE '27
                msg = "Incomplete or invalid file association"
            Case SE_ERR_DDETIMEOUT '28
                msg = "DDE Time out"
            Case SE_ERR_DDEFAIL '29
                msg = "DDE transaction failed"
            Case SE_ERR_DDEBUSY '30
                msg = "DDE busy"
            Case SE_ERR_NOASSOC '31
                msg = "No association for file extension"
            Case ERROR_BAD_FORMAT '11
                msg = "Invalid EXE file or error in EXE image"
            Case Else
                msg = "Unknown error: " & result
        End Select
        GetFileError = msg
    End Function

    ''' <summary>
    ''' Expects an extension without its dot, as GetFileExt returns it. Option Compare Text makes
    ''' "jpg" match "JPG".
    ''' </summary>
    Private Function IsImage(ByRef fileExt As String) As Boolean

        If fileExt = "BMP" Or fileExt = "EMF" Or _
           fileExt = "FAX" Or fileExt = "GIF" Or _
           fileExt = "JPEG" Or fileExt = "JPG" Or _
           fileExt = "PSD" Or fileExt = "PCD" Or _
           fileExt = "PCX" Or fileExt = "PNG" Or _
           fileExt = "PNM" Or fileExt = "TIFF" Or _
           fileExt = "TIF" Or fileExt = "TGA" Or _
           fileExt = "TLA" Or fileExt = "WBMP" Or _
           fileExt = "WMF" Then
            IsImage = True
        Else
            IsImage = False
        End If
    End Function

    ''' <summary>
    ''' A linear search of m_listOfAlreadyPrinted that adds the ID when it is missing. It returns
    ''' True only for repeats, so the first call for an ID returns False and marks it before any
    ''' printing happens. An empty ID returns False and is not stored.
    ''' </summary>
    Private Function IsAlreadyPrinted(ByVal myEntryId As String) As Boolean
        Dim ret As Boolean = False
        Dim isPrinted As Boolean = False
        If myEntryId <> "" Then

            For i = 0 To m_listOfAlreadyPrinted.Count() - 1
                If myEntryId = m_listOfAlreadyPrinted.Item(i) Then
                    isPrinted = True
                    Exit For
                End If
            Next
            If isPrinted = False Then
                m_listOfAlreadyPrinted.Add(myEntryId)
            End If
        End If
        IsAlreadyPrinted = isPrinted

    End Function

    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        ' Every log line goes through the shared engine, so this works only while
        ' GlobalShared.m_engine is set.
        GlobalShared.m_engine.WriteToLog(Me, functionName, msg)
    End Sub

    ''' <summary>
    ''' The entry point of the worker thread. PDF jobs store their result in ProcessInfo.success,
    ''' while item jobs call PrintItem, whose return value is not kept here. An exception shows a
    ''' box from the worker thread and leaves ProcessInfo as the job left it.
    ''' </summary>
    Private Sub DoWork(ByVal job As Object)
        Try

            With CType(job, CPrintItem)
                If (.ProcessInfo.PrintPDF) Then
                    .ProcessInfo.success = .PrintPDF()
                Else
                    .PrintItem()
                End If
            End With

        Catch e As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & e.Message, , "AutoPrint.DoPDFWork_1")
        End Try
    End Sub

    ''' <summary>
    ''' Turns an Outlook item into an RDOMail. It filters by message class, saves the item when
    ''' needed, decrypts signed or encrypted items, and checks that the attachment counts agree.
    ''' When that fails it reloads by entry ID and then by subject from Drafts. It returns Nothing
    ''' when the class is excluded or every lookup fails.
    ''' </summary>
    Private Function FetchRDOMail(ByVal olItem As Object) As Redemption.RDOMail

        On Error GoTo ErrorHandler
        Dim lineNumber As Integer = 2
        FetchRDOMail = Nothing
        Dim theRDOMail As Redemption.RDOMail = Nothing

        Dim entryID As String
        lineNumber = 4

        WriteToLog("ProcessItem", "Entering with subject '" & olItem.Subject & "' and type '" & CYSUtil.OutlookTypeName(olItem) & "'")

        lineNumber = 6
        Dim isMsgClassAllowed As Boolean = MyAllowedMessageClass(olItem.MessageClass)
        If isMsgClassAllowed Then
            lineNumber = 8
            Dim doSave As Boolean = True
            Dim olApplication = GlobalShared.m_engine.olApp
            ' On Outlook major version 15, MeetingItems are not saved. Items already marked Saved
            ' are never saved again.
            If (olApplication.Version.StartsWith("15")) Then

                If (CYSUtil.OutlookTypeName(olItem) = "MeetingItem") Then
                    doSave = False
                    WriteToLog("ProcessItem", "Save declined for " & CYSUtil.OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
                End If

            End If
            If olItem.Saved Then
                doSave = False
            End If
            lineNumber = 10
            ' From here on, errors are suppressed. A failed Save or a failed RDO conversion leaves
            ' theRDOMail as Nothing and falls through to the reload by entry ID.
            On Error Resume Next

            If doSave Then
                olItem.Save()
                WriteToLog("ProcessItem", "Calling Save on " & CYSUtil.OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
            End If

            lineNumber = 500

            Dim itemSignedOrEncrypted As Boolean = IsItSignedOrEncrypted(olItem)
            theRDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(olItem, itemSignedOrEncrypted)
            If itemSignedOrEncrypted Then
                lineNumber = 502
                ' The signed or encrypted wrapper is treated as an RDOEncryptedMessage so that its
                ' decrypted copy can replace it.
                Dim dec As Redemption.RDOEncryptedMessage = theRDOMail
                theRDOMail = Nothing
                lineNumber = 504

                theRDOMail = dec.GetDecryptedMessage()
            End If
            lineNumber = 20

            WriteToLog("FetchRDOMail", "Number of RDO attachments: " & theRDOMail.Attachments.Count)
            WriteToLog("FetchRDOMail", "Number of Outlook attachments: " & olItem.Attachments.Count)
            ' Different counts drop the RDO object. For example, 2 Outlook attachments against 0
            ' RDO attachments forces the reload below.
            If (olItem.Attachments.Count <> theRDOMail.Attachments.Count) Then
                theRDOMail = Nothing
            End If
            lineNumber = 22

            If theRDOMail Is Nothing Then


                entryID = olItem.EntryID

                theRDOMail = m_rdoSession.GetMessageFromID(entryID)
                If (theRDOMail Is Nothing) Then
                    lineNumber = 24
                    ' The Drafts search by subject is the last fallback, for items that cannot be
                    ' opened by entry ID.
                    theRDOMail = FindInDrafts(m_rdoSession, olItem.Subject)
                End If

                ' Clears any error left by the lookups above before the Nothing check and the
                ' return to the normal handler.
                Err.Clear()

                If theRDOMail Is Nothing Then
                    CYSUtil.YSUtil_MsgBox("Error occurred: Failed to obtain item.", vbOKOnly, "")
                    Exit Function
                End If
                WriteToLog("FetchRDOMail", "Redo Number of RDO attachments: " & theRDOMail.Attachments.Count)

            End If
            On Error GoTo ErrorHandler
        End If

        FetchRDOMail = theRDOMail

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNumber & " Reason: " & Err.Description, vbOKOnly, "AutoPrint.FetchRDOMail")

    End Function
    ''' <summary>
    ''' Scans Drafts from the last index down to 1 and returns the first item whose subject equals
    ''' the given text, or Nothing. Under Option Compare Text the subject match ignores case.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As Redemption.RDOSession, ByRef subjectToLookFor As String) As Redemption.RDOMail
        On Error GoTo ErrorHandler
        Dim success As Boolean

        FindInDrafts = Nothing

        Dim theDrafts As Redemption.RDOFolder
        theDrafts = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)

        Dim theItems As Redemption.RDOItems
        theItems = theDrafts.Items

        Dim lookingEmail As Redemption.RDOMail = Nothing
        Dim count As Integer
        ' The count is read once, and items are indexed from 1.
        For count = theItems.Count To 1 Step -1
            lookingEmail = theDrafts.Items.Item(count)
            If lookingEmail.Subject = subjectToLookFor Then
                success = True
                Exit For
            End If
            lookingEmail = Nothing
        Next

        If success Then
            FindInDrafts = lookingEmail
        End If
        lookingEmail = Nothing
        theItems = Nothing
        theDrafts = Nothing
        Exit Function

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.FindInDrafts")
        lookingEmail = Nothing
        theItems = Nothing
        theDrafts = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Returns True unless the class matches an entry in the "; "-separated FormsList setting,
    ''' either as a whole or with "IPM.Note." removed. For example, a list of "Custom.Request" and
    ''' the class "IPM.Note.Custom.Request" give "Custom.Request", a match, so the function returns
    ''' False. An error keeps the True set at the start.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean
        On Error GoTo ErrorHandler
        MyAllowedMessageClass = True
        Dim listOfForms As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FormsList", "")
        If listOfForms <> vbNullString Then
            Dim myKeywordClass As CKeywords = New CKeywords
            myKeywordClass.KeywordListDelimiter = "; "
            myKeywordClass.KeywordList = listOfForms

            Dim count As Integer
            For count = 0 To myKeywordClass.PhraseCount - 1
                Dim formClassName As String = myKeywordClass.PhraseItem(count)
                WriteToLog("AllowedMessageClass", "Checking " & messageClassName & " vs " & formClassName)
                If messageClassName.Equals(formClassName, StringComparison.CurrentCultureIgnoreCase) Then
                    Return False
                Else
                    ' a form class usually comes with an "IPM.Note." prefix, e.g. IPM.Note.Custom.Request
                    If messageClassName.StartsWith("IPM.Note.") Then
                        Dim messageSimpleClassName As String = messageClassName.Replace("IPM.Note.", "")
                        WriteToLog("AllowedMessageClass", "Checking " & messageSimpleClassName & " vs " & formClassName)
                        If messageSimpleClassName.Equals(formClassName, StringComparison.CurrentCultureIgnoreCase) Then
                            Return False
                        End If
                    End If
                End If

            Next
        End If
        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.AllowedMessageClass")
    End Function

    ''' <summary>
    ''' Decides first by message class, lowered to lowercase, and then by a security-flags property.
    ''' For MailItem and PostItem, the property is read only when the class did not already match.
    ''' For RDO objects it is always read, and its answer replaces the class result. An error shows
    ''' a box and returns False.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim ret As Boolean
        Dim messageClass As String = olEmail.MessageClass
        messageClass = messageClass.ToLower

        If messageClass = "ipm.note.smime.multipartsigned" Then
            ret = True
        ElseIf messageClass = "ipm.note.secure.sign" Then
            ret = True
        ElseIf messageClass = "ipm.note.secure" Then
            ret = True
        ElseIf messageClass = "ipm.note.smime" Then
            ret = True
        Else
            ret = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " & messageClass & "; Signed: " & ret)

        ' Outlook items read the property through PropertyAccessor, and RDO objects read it
        ' through Fields. Other item types keep the class-based answer.
        If CYSUtil.OutlookTypeName(olEmail) = "MailItem" Or CYSUtil.OutlookTypeName(olEmail) = "PostItem" Then
            If Not ret Then
                Dim pa As Outlook.PropertyAccessor = olEmail.PropertyAccessor
                Dim securityFlags As Long = pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003")

                WriteToLog("IsItSigned", "Original flag value is: " & securityFlags)
                ' Bit 1 (encrypted) or bit 2 (signed) decides the result here, and it overrides
                ' the message-class check. For example, 1, 2 or 3 returns True, while 0 returns False.
                If securityFlags And 1 Then

                    WriteToLog("IsItSigned", "Encrypted: True")

                End If

                If securityFlags And 3 Then

                    WriteToLog("IsItSigned", "Signed: True")
                    ret = True
                Else

                    WriteToLog("IsItSigned", "Signed: False")
                    ret = False

                End If
                CYSUtil.YSUtil_DestroyComObject(pa)
                pa = Nothing
            End If
        ElseIf CYSUtil.OutlookTypeName(olEmail).StartsWith("RDO") Then
            ' This branch runs even when the class check already returned True, so the flags alone
            ' decide the result here.
            Dim securityFlags As Long = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
            WriteToLog("IsItSignedRDO", "Original flag value is: " & securityFlags)
            If securityFlags And 1 Then
                WriteToLog("IsItSignedRDO", "Encrypted: True")

            End If

            If securityFlags And 3 Then
                WriteToLog("IsItSignedRDO", "Signed: True")

                ret = True
            Else

                WriteToLog("IsItSignedRDO", "Signed: False")
                ret = False

            End If
        End If
        IsItSignedOrEncrypted = ret

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.IsItSignedOrEncrypted")
    End Function

    ''' <summary>
    ''' Builds options from the PrintEmailWanted, FilterAttachmentsText and PrintAttachmentsWanted
    ''' settings and runs an item job on a worker thread. It then copies success and HasBeenPrinted
    ''' back from the job. When FetchRDOMail returns Nothing, it returns False and leaves
    ''' HasBeenPrinted as the caller passed it.
    ''' </summary>
    Public Function Print(ByRef item As Object, ByRef HasBeenPrinted As Boolean) As Boolean
        Dim theRDOMail As Redemption.RDOMail
        Dim opts As CPrintItem.Options = New CPrintItem.Options()
        On Error GoTo ErrorHandler
        theRDOMail = FetchRDOMail(item)
        If theRDOMail IsNot Nothing Then
            ' The stored text goes through CInt, so a non-numeric value raises an error and sends
            ' the call to the handler, which returns False.
            opts.WhatToPrintEmailWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintEmailWanted", "0"))
            opts.WhatToPrintAttachmentsFilter = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterAttachmentsText", "")
            opts.WhatToPrintAttachmentsWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintAttachmentsWanted", "0"))


            _ProcessPrint = New CPrintItem()
            Dim job As CPrintItem = _ProcessPrint

            _ProcessPrint.ProcessInfo.RdoSession = m_rdoSession
            _ProcessPrint.ProcessInfo.Engine = GlobalShared.m_engine
            _ProcessPrint.ProcessInfo.olApp = GlobalShared.m_engine.olApp
            _ProcessPrint.ProcessInfo.RDOMail = theRDOMail
            _ProcessPrint.ProcessInfo.LangStrings = m_langStrings
            _ProcessPrint.ProcessInfo.TheOptions = opts
            ' PrintPDF = False routes DoWork to PrintItem, which works from the RDOMail set above.
            _ProcessPrint.ProcessInfo.PrintPDF = False
            _ProcessPrint.ProcessInfo.PrintFileName = ""
            Dim workerThread = New Thread(AddressOf DoWork)
            workerThread.Start(job)

            ' The caller is blocked until the worker ends. DoEvents lets other events reach this
            ' class in the meantime, and they may replace _ProcessPrint, so the results are read
            ' from the local job.
            While workerThread.IsAlive
                Application.DoEvents()
                Thread.Sleep(100)
            End While

            Dim success As Boolean = job.ProcessInfo.success
            HasBeenPrinted = job.ProcessInfo.HasBeenPrinted
            If (success = True) Then
                WriteToLog("YSSendMessage", "Successfully printed email with subject '" & theRDOMail.Subject & "'")
            Else
                WriteToLog("YSSendMessage", "Error printed email with subject '" & theRDOMail.Subject & "'")
            End If

            ' The RDOMail is released only after the worker has finished with it.
            CYSUtil.YSUtil_DestroyComObject(theRDOMail)
            theRDOMail = Nothing
            job.Dispose()
            Return success
        End If
        Return False
ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.Print")

        Return False

    End Function

    ''' <summary>
    ''' Reads the settings through WordSettting and copies five of its options into the shared
    ''' GlobalShared.m_WordSetting. It runs on the thread that YSStartup starts.
    ''' </summary>
    Private Sub DoWordStartUp()
        Dim wsetting As WordSettting = New WordSettting
        Try
            wsetting.GetUserWordSettings()
            GlobalShared.m_WordSetting.wordAppAutomationSecurity = wsetting.WordOptions.wordAppAutomationSecurity
            GlobalShared.m_WordSetting.wordAppDisplayAlerts = wsetting.WordOptions.wordAppDisplayAlerts
            GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType = wsetting.WordOptions.wordAppOptionsCheckSpellingAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType = wsetting.WordOptions.wordAppOptionsCheckGrammarAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling = wsetting.WordOptions.wordAppOptionsCheckGrammarWithSpelling
        Catch e As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & e.Message, , "AutoPrint.DoPDFWork_1")
        End Try
    End Sub
    ''' <summary>
    ''' Resolves FullPath through the shared session. It returns True only when the folder is found
    ''' with matching IDs. It returns False after updating myFolder and setting FixIt when the IDs
    ''' differ, and False with "missing" messages when the path does not resolve or is empty.
    ''' Without a session it returns False silently.
    ''' </summary>
    Public Function CheckAndFixFolder(ByRef myFolder As CFolder, ByRef FixIt As Boolean, FullPath As String) As Boolean
        On Error GoTo ErrorHandler
        If m_rdoSession Is Nothing Then
            Exit Function
        End If

        ' first get the appTitle
        Dim appTitle As String = CYSUtil.YSUtil_GetAppTitle()
        Dim pathFolder As Redemption.RDOFolder
        Dim folderEntryID As String
        Dim folderStoreID As String
        ' An empty path skips the lookup and is reported as missing.
        If FullPath.Length <> 0 Then
            pathFolder = m_rdoSession.GetFolderFromPath(FullPath)
            If (pathFolder IsNot Nothing) Then
                ' True is returned only when the path resolves and both IDs match. When the IDs
                ' differ, myFolder is updated, FixIt is set and False is returned.
                If pathFolder.EntryID = myFolder.EntryId And pathFolder.StoreID = myFolder.StoreId Then
                    WriteToLog("CheckAndFixFolder", "Folder " & FullPath & " found.")
                    Return True
                End If
                ' The box is shown before the IDs are copied, and the caller decides through FixIt
                ' whether to save them.
                CYSUtil.YSUtil_MsgBox("Folder " & FullPath & " fixed.", , "AutoPrint.CheckAndFixFolder")
                myFolder.EntryId = pathFolder.EntryID
                myFolder.StoreId = pathFolder.StoreID
                FixIt = True
            End If
        Else
            pathFolder = Nothing
        End If
        ' A missing folder is reported twice, once through the utility message box and once
        ' through a standard exclamation dialog.
        If pathFolder Is Nothing Then
            CYSUtil.YSUtil_MsgBox("Folder " & FullPath & " missing.", , "AutoPrint.CheckAndFixFolder")

            System.Windows.Forms.MessageBox.Show("Folder " & FullPath & " missing.", "Folder Path Not found",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Return False
ErrorHandler:
        ' An error raised by GetFolderFromPath leaves pathFolder as Nothing, so the missing-folder
        ' messages appear as well as the error box, and the function returns False.
        If pathFolder Is Nothing Then
            CYSUtil.YSUtil_MsgBox("Folder " & FullPath & " missing.", , "AutoPrint.CheckAndFixFolder")

            System.Windows.Forms.MessageBox.Show("Folder " & FullPath & " missing.", "Folder Path Not found",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrint.CheckAndFixFolder")
        Exit Function
    End Function

End Class
