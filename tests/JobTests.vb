Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports AutoPrint.AutoPrintShared
Imports Microsoft.Win32
Imports Xunit

' One test for each job of the module, through the module as the host starts it.
Public Class JobTests
    Inherits ModuleCase

    <Fact>
    Public Sub IdentityForTheEngine()
        ' The module is created by its ProgId, as the host creates it. It is not started, because
        ' only the identity properties are read.
        TheModule = CreateObject("CAutoPrint_NET.CAutoPrint")
        Assert.Equal("6", TheModule.Key)
        Assert.Equal("AutoPrint", TheModule.RegistryName)
        Assert.Equal("Auto Print", TheModule.FriendlyName)
    End Sub

    <Fact>
    Public Sub StartupWritesAddInIdAndReadsTheUsersWordOptions()
        ' The Word options are set on a Word instance before startup so the module has known
        ' values to read. Spelling is set to True and grammar to False, so the two assertions can
        ' tell which option fed which field.
        Dim word As New Microsoft.Office.Interop.Word.Application()
        word.Options.CheckSpellingAsYouType = True
        word.Options.CheckGrammarAsYouType = False
        Try
            ' The shared settings are cleared first so that the polling below waits for a fresh
            ' read rather than finding values left by an earlier case.
            ElnetoShared.GlobalShared.m_WordSetting = Nothing
            Start()
            ' AddInId must match the Key "6" that IdentityForTheEngine checks.
            Assert.Equal("6", Setting("AddInId"))
            ' The loop polls up to 100 times, 100 ms apart, for about ten seconds in all. It stops
            ' once wordAppDisplayAlerts is nonzero, so the settings may arrive after Start
            ' returns.
            For i As Integer = 1 To 100
                If ElnetoShared.GlobalShared.m_WordSetting.wordAppDisplayAlerts <> 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(-1, ElnetoShared.GlobalShared.m_WordSetting.wordAppDisplayAlerts)
            Assert.True(ElnetoShared.GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType)
            Assert.False(ElnetoShared.GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType)
        Finally
            ' Only the grammar option is put back to True; spelling stays as set above.
            word.Options.CheckGrammarAsYouType = True
        End Try
    End Sub

    <Fact>
    Public Sub ExplorerOpenRepairsTheWatchedFolderAndTurnsOffOutlooksAttachmentPrinting()
        ' WatchInbox stores "old" as the entry and store ids, so the first two assertions prove
        ' Start replaced them with the real Inbox ids.
        WatchInbox()
        ' Print Attachments is set to 1 beforehand; after startup it must read 0.
        ' ShutdownPutsOutlooksAttachmentPrintingBack checks the reverse step.
        Registry.CurrentUser.CreateSubKey(PrintingKey).SetValue("Print Attachments", 1, RegistryValueKind.DWord)
        Start()
        Assert.Equal(Engine.Inbox.EntryID, Setting("FolderEntryId0"))
        Assert.Equal(Engine.Inbox.StoreID, Setting("FolderStoreId0"))
        Assert.Contains(Engine.Inbox, Engine.Subscribed)
        Assert.Equal(0, Registry.CurrentUser.OpenSubKey(PrintingKey).GetValue("Print Attachments"))
    End Sub

    <Fact>
    Public Sub ExplorerOpenWithNoFolderRegisteredSetsFolderCountZero()
        ' A FolderCount of 2 is stored with no FolderName or id entries behind it. The module must
        ' subscribe to nothing and rewrite the count as "0".
        Settings("FolderCount=2")
        Start()
        Assert.Empty(Engine.Subscribed)
        Assert.Equal("0", Setting("FolderCount"))
    End Sub

    <Fact>
    Public Sub ArrivingMailIsPrintedThroughWordThenMarked()
        WatchInbox()
        Settings("PrintEmailWanted=1", "PrintSuccessCategory=Printed")
        Start()
        Dim item = Arrive("plain.eml")
        ' Assert.Single fails unless exactly one job was spooled. Its first field names the
        ' program, and its options field must end with the first line of the printed mail, which
        ' here is expected to be the current user's name.
        Dim line As String = Assert.Single(SpoolLines())
        Assert.StartsWith("Word" & vbTab, line)
        Assert.EndsWith("firstline=" & Environment.UserName, line)
        Assert.Equal("Printed", item.Categories)
        Assert.False(item.UnRead)
        ' With (?s) the dots also match line breaks, so the four statuses only have to appear in
        ' this order anywhere in the captured console output.
        Assert.Matches("(?s)Status:Processing.*Status:Busy.*Status:Done.*Status:Ready", Output.ToString())
    End Sub

    <Fact>
    Public Sub EachAttachmentIsPrintedByItsOwnRoute()
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.*")
        Start()
        Arrive("types.eml")
        ' Printed anchors each pattern with ^ and $, and the optional (-\d+) allows a numbered
        ' copy. For example, "a-2.pdf" matches but "aa.pdf" does not.
        Assert.Equal(1, Printed("PrintHelperGnostice", "a(-\d+)?\.pdf"))
        Assert.Equal(1, Printed("PrintHelperGnostice", "b(-\d+)?\.png"))
        Assert.Equal(1, Printed("Word", "c(-\d+)?\.docx"))
        Assert.Equal(1, Printed("Excel", "d(-\d+)?\.xlsx"))
        Assert.Equal(1, Printed("PrintHelperGnostice", "TEMP.*\.pdf"))          ' e.pptx, through PowerPoint to PDF
        Assert.Equal(1, Printed("Publisher", "f(-\d+)?\.pub"))
        Assert.Equal(1, Printed("PrintHelperGnostice", "AutoPrint.*\.pdf"))     ' g.zip's PDF
        Assert.Equal(1, Printed("Word", "AutoPrint.*\.txt"))                    ' g.zip's text
        Assert.Equal(1, Printed("PrintHelperGnostice", "invoice(-\d+)?\.pdf"))  ' h.eml's own attachment
        Assert.Equal(1, Printed("shell32", "i(-\d+)?\.abc"))
        ' The ten assertions above account for ten jobs. The total of 10 therefore also proves
        ' that no extra job was spooled.
        Assert.Equal(10, SpoolLines().Length)
    End Sub

    <Fact>
    Public Sub PrintRequestAnswersTrueOrFalseAfterTheRetry()
        Start()
        ' YSSendMessage answers with the strings "True" and "False", not Booleans.
        Assert.Equal("True", TheModule.YSSendMessage("Print:" & Data("sample.pdf")))
        Assert.Equal(1, Printed("PrintHelperGnostice", "sample\.pdf"))
        Assert.Equal("False", TheModule.YSSendMessage("Print:" & Data("missing.pdf")))
        ' LogSince reads only what was logged since this case began, so the retry line must come
        ' from the failed print above.
        Assert.Contains("Retry = Basic", LogSince())
        Assert.Equal("noerror", TheModule.YSSendMessage("Status?"))
        ' The failed print must leave no job behind, so the spool still holds only sample.pdf's
        ' line, and the status query still answers "noerror".
        Assert.Single(SpoolLines())
    End Sub

    <Fact>
    Public Sub ShutdownPutsOutlooksAttachmentPrintingBack()
        Registry.CurrentUser.CreateSubKey(PrintingKey).SetValue("Print Attachments", 1, RegistryValueKind.DWord)
        Start()
        TheModule.YSShutdown()
        Assert.Equal(1, Registry.CurrentUser.OpenSubKey(PrintingKey).GetValue("Print Attachments"))
        ' After YSShutdown the shared engine is Nothing, which also keeps Dispose from shutting
        ' the module down a second time.
        Assert.Null(ElnetoShared.GlobalShared.m_engine)
    End Sub

    <Fact>
    Public Sub PageSetupSavesOnOkOnly()
        Dim file As String = SettingsFile("PageSettings - AutoPrintPDF.xml")
        Using Answer(DialogResult.Cancel)
            ' PageSetup returns True whether the dialog is cancelled or accepted. Only the file on
            ' disk shows the difference: none after Cancel, one after OK.
            Assert.True(New CPrinterSettings().PageSetup("AutoPrintPDF"))
        End Using
        Assert.False(IO.File.Exists(file))
        Using Answer(DialogResult.OK)
            Assert.True(New CPrinterSettings().PageSetup("AutoPrintPDF"))
        End Using
        Assert.True(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub PrinterSetupSavesOnOkAndReturnsTheGivenNameOnCancel()
        Dim file As String = SettingsFile("PageSettings - Front Desk.xml")
        Using Answer(DialogResult.Cancel)
            ' On Cancel the printer name passed in comes back unchanged. On OK the expected name
            ' is the default printer's, since Answer accepts the dialog without choosing anything.
            Assert.Equal("Front Desk", New CPrinterSettings().PrinterSetup("Front Desk"))
        End Using
        Assert.False(IO.File.Exists(file))
        Using Answer(DialogResult.OK)
            Assert.Equal(New PrinterSettings().PrinterName, New CPrinterSettings().PrinterSetup("Front Desk"))
        End Using
        Assert.True(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub SavedPrintSettingsAreReadElseTheDefaultPrinter()
        ' SettingsFile deletes the file, so the first fetch must fall back to the default printer.
        SettingsFile("EmailPageSettings.xml")
        Assert.Equal(New PrinterSettings().PrinterName, New CPrinterSettings().FetchPrinterSettings(True).PrinterName)
        SavePageSettings("EmailPageSettings.xml", 3)
        Assert.True(New CPrinterSettings().FetchPageSettings(True).Landscape)
        Assert.Equal(3, New CPrinterSettings().FetchPrinterSettings(True).Copies)
        ' With False the fetch must not pick up EmailPageSettings.xml, so it keeps a single copy
        ' instead of 3.
        Assert.Equal(1, New CPrinterSettings().FetchPrinterSettings(False).Copies)
    End Sub

    <Fact>
    Public Sub HtmlIsPrintedThroughWordWithTheSavedSettings()
        SavePageSettings("PageSettings.xml", 2)
        Dim page As String = Path.Combine(Spool, "menu.html")
        File.WriteAllText(page, "<html><body><p>Menu of the day</p></body></html>")
        Assert.True(New CPrintHTML().PrintHTML(page, New CPrintItem.Options()))
        Dim line As String = Assert.Single(SpoolLines())
        ' SavePageSettings stores margins of 100 hundredths of an inch, which is one inch, or 72
        ' points. That is why the options read "margins=72,72,72,72" along with copies=2 and
        ' landscape.
        Assert.Matches("^Word\t[^\t]+\t.*menu\.html\tcopies=2;.*orientation=landscape; margins=72,72,72,72;.*firstline=Menu of the day$", line)
        ' The Running value is read before the failing call. Within 2000 ms it must drop back to
        ' at most that value, so a failed print may not leave Word behind.
        Dim running As Integer = Microsoft.Office.Interop.Word.Application.Running
        Assert.False(New CPrintHTML().PrintHTML(Path.Combine(Spool, "gone.html"), New CPrintItem.Options()))
        Assert.True(Threading.SpinWait.SpinUntil(Function() Microsoft.Office.Interop.Word.Application.Running <= running, 2000), "Word is left running")
    End Sub

    ' The path of a settings file in the engine's folder, removed now and when the case ends.
    Private Function SettingsFile(ByVal name As String) As String
        ' The folder and the name are joined by plain concatenation, so the folder returned must
        ' end with a separator.
        Dim file As String = ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder() & name
        ' The file is deleted first so that one left by an earlier run cannot make an Exists
        ' assertion pass. It is recorded so that Finish deletes it again.
        IO.File.Delete(file)
        m_files.Add(file)
        Return file
    End Function
    Private ReadOnly m_files As New List(Of String)

    ' Landscape, one-inch margins and the given copies, saved as the module's dialogs save them.
    Private Sub SavePageSettings(ByVal name As String, ByVal copies As Short)
        ' Margins are in hundredths of an inch, so 100 gives the one-inch margins named above.
        Dim page As New PageSettings() With {.Landscape = True, .Margins = New Margins(100, 100, 100, 100)}
        page.PrinterSettings.Copies = copies
        page.PrinterSettings.Duplex = Duplex.Default
        Using w As New StreamWriter(SettingsFile(name))
            ' XmlSerializer writes the PageSettings, together with its nested PrinterSettings, as
            ' XML into the file that SettingsFile has just cleared.
            Call New XmlSerializer(GetType(PageSettings)).Serialize(w, page)
        End Using
    End Sub

    ' Answers the next dialog as a user would, with OK or Cancel.
    Private Shared Function Answer(ByVal result As DialogResult) As Timer
        ' This is a Windows Forms timer, so its Tick runs on the UI thread. A modal dialog's
        ' message loop keeps pumping while ShowDialog blocks, so the tick can answer that dialog.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       ' The timer stops at the first modal form it finds, so only
                                       ' one dialog is answered. Setting DialogResult then closes
                                       ' that form.
                                       t.Stop()
                                       f.DialogResult = result
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        ' Callers wrap the timer in Using, so it is disposed even when no dialog appeared.
        Return t
    End Function

    ''' <summary>
    ''' ModuleCase.Dispose calls this before shutting down the module, and it deletes every settings
    ''' file that SettingsFile recorded in this case.
    ''' </summary>
    Protected Overrides Sub Finish()
        For Each f As String In m_files
            File.Delete(f)
        Next
    End Sub
End Class
