Imports System.IO
Imports ElnetoInterfaceEngine
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook

' One case: settings cleared, a spool folder of its own, and the module started as the host starts it.
Public MustInherit Class ModuleCase
    Implements IDisposable

    Protected Const PrintingKey As String = "Software\Microsoft\Office\16.0\Outlook\Printing"
    Protected ReadOnly Engine As New Engine()
    Protected ReadOnly Spool As String = Path.Combine(Path.GetTempPath(), "autoprint-tests", Guid.NewGuid().ToString("N"))
    Protected ReadOnly Output As New StringWriter()
    Protected TheModule As IModuleAPI
    Private ReadOnly m_console As TextWriter = Console.Out
    Private ReadOnly m_logStart As Long

    Protected Sub New()
        Environment.SetEnvironmentVariable("PRINT_SPOOL", Spool)
        Directory.CreateDirectory(Spool)
        ClearSettings()
        Console.SetOut(Output)
        m_logStart = If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
    End Sub

    Protected Shared ReadOnly Property LogFile As String
        Get
            Return ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder() & "Elneto.log"
        End Get
    End Property

    Protected Shared Function Data(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    Protected Shared Function Setting(ByVal key As String) As String
        Return GetSetting("Elneto", "AutoPrint", key, "")
    End Function

    ' Each "Key=Value" into the module's settings, as the engine's options screen writes them.
    Protected Shared Sub Settings(ByVal ParamArray pairs As String())
        For Each pair As String In pairs
            Dim eq As Integer = pair.IndexOf("="c)
            SaveSetting("Elneto", "AutoPrint", pair.Substring(0, eq), pair.Substring(eq + 1))
        Next
    End Sub

    Private Shared Sub ClearSettings()
        Try
            DeleteSetting("Elneto", "AutoPrint")
        Catch ex As ArgumentException
        End Try
    End Sub

    ' The Inbox watched, as a user sets it up.
    Protected Shared Sub WatchInbox()
        Settings("FolderCount=1", "FolderName0=Inbox", "FolderFullPath0=\\Mailbox\Inbox", "FolderEntryId0=old", "FolderStoreId0=old")
    End Sub

    Protected Sub Start()
        TheModule = CreateObject("CAutoPrint_NET.CAutoPrint")
        TheModule.YSStartup(Engine)
        TheModule.YSExplorerOpen(New Outlook.Explorer())
    End Sub

    ' A mail file arrives in the Inbox and the engine hands it to the module.
    Protected Function Arrive(ByVal name As String, Optional ByVal prepare As Action(Of Outlook.MailItem) = Nothing) As Outlook.MailItem
        Dim item As Outlook.MailItem = Engine.Deliver(Data(name))
        If prepare IsNot Nothing Then prepare(item)
        Raise(item)
        Return item
    End Function

    Protected Sub Raise(ByVal item As Object)
        TheModule.YSItemEvent(EventSelectors.EventSelectorType.EventSelectorOlItemAdd, item, False, Engine.Inbox.EntryID, Engine.Inbox.StoreID)
    End Sub

    ' What was printed: one line a job, program TAB printer TAB file TAB options.
    Protected Function SpoolLines() As String()
        Dim log As String = Path.Combine(Spool, "jobs.log")
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    ' How many jobs the program printed of files whose name matches the pattern.
    Protected Function Printed(ByVal program As String, ByVal fileName As String) As Integer
        Return SpoolLines().Count(Function(l) l.Split(ControlChars.Tab)(0) = program AndAlso Text.RegularExpressions.Regex.IsMatch(Path.GetFileName(l.Split(ControlChars.Tab)(2)), "^" & fileName & "$"))
    End Function

    ' The module's log lines written during this case.
    Protected Function LogSince() As String
        If Not File.Exists(LogFile) Then Return ""
        Using s As New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            s.Seek(Math.Min(m_logStart, s.Length), SeekOrigin.Begin)
            Return New StreamReader(s).ReadToEnd()
        End Using
    End Function

    Protected Overridable Sub Finish()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Finish()
        If TheModule IsNot Nothing AndAlso ElnetoShared.GlobalShared.m_engine IsNot Nothing Then TheModule.YSShutdown()
        Console.SetOut(m_console)
        ClearSettings()
        Registry.CurrentUser.DeleteSubKeyTree(PrintingKey, False)
    End Sub
End Class
