Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports AutoPrint.AutoPrintShared
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

' The rules the jobs rest on: which mail and which attachments print, and what happens to the mail.
Public Class RuleTests
    Inherits ModuleCase

    ' plain.eml: from Alice Sender <alice@example.com> to bob@example.com, subject "Weekly report".
    <Theory>
    <InlineData("FilterSender", "Alice*", True)>
    <InlineData("FilterSender", "Carol", False)>
    <InlineData("FilterSubject", "report", True)>
    <InlineData("FilterSubject", "invoice", False)>
    <InlineData("FilterSenderAddress", "*@example.com", True)>
    <InlineData("FilterSenderAddress", "*@other.org", False)>
    <InlineData("FilterTo", "bob@example.com", True)>
    <InlineData("FilterTo", "eve@example.com", False)>
    Public Sub EmailFiltersPassOrStopTheMail(ByVal filter As String, ByVal text As String, ByVal passes As Boolean)
        ' The sender filter matches the display name with a wildcard ("Alice*" against "Alice
        ' Sender"), and the subject filter passes "report" inside "Weekly report". Each filter
        ' needs both FilterEnabled and its own Enabled flag.
        Settings("PrintEmailWanted=1", "FilterEnabled=True", filter & "Enabled=1", filter & "Text=" & text, "PrintSuccessCategory=Printed", "PrintFailureCategory=Failed")
        Start()
        Dim item = Arrive("plain.eml")
        Assert.Equal(If(passes, 1, 0), SpoolLines().Length)
        ' A mail stopped by a filter gets no category at all, even with PrintFailureCategory set.
        ' Only a passing mail is marked, with the success category.
        Assert.Equal(If(passes, "Printed", ""), item.Categories)
        ' A passing mail ends up read. A stopped one stays unread, so it still looks new in the
        ' inbox.
        Assert.Equal(Not passes, item.UnRead)
        Assert.Contains(If(passes, "Successfully printed MailItem: True", "Email did not pass filters"), Output.ToString())
    End Sub

    <Fact>
    Public Sub AttachmentFilterAndExceptionsListChooseWhatPrints()
        ' The extension list is split on "; " and "*.PDF" is written in upper case. Because a.pdf
        ' is in ExceptionsList, only the .docx goes out, and a single spool line proves nothing
        ' else printed.
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.PDF; *.docx", "ExceptionsList=a.pdf")
        Start()
        Arrive("types.eml")
        ' The optional "-digits" allows for the file being saved under a suffixed name when the
        ' plain one is taken.
        Assert.Equal(1, Printed("Word", "c(-\d+)?\.docx"))
        Assert.Single(SpoolLines())
    End Sub

    <Theory>
    <InlineData("Custom.Request")>
    <InlineData("IPM.Note.Custom.Request")>
    Public Sub ExcludedFormIsNotPrinted(ByVal form As String)
        ' The form may be listed either bare or with its "IPM.Note." prefix. Both must exclude a
        ' mail whose MessageClass is the full name.
        Settings("PrintEmailWanted=1", "FormsList=Other.Form; " & form, "PrintFailureCategory=Failed")
        Start()
        ' An excluded form gets the failure category, unlike a filtered mail, which gets none.
        Dim item = Arrive("plain.eml", Sub(m) m.MessageClass = "IPM.Note.Custom.Request")
        Assert.Empty(SpoolLines())
        Assert.Equal("Failed", item.Categories)
    End Sub

    <Fact>
    Public Sub MailSeenTwiceIsPrintedOnce()
        Settings("PrintEmailWanted=1")
        Start()
        Dim item = Arrive("plain.eml")
        ' Raising the arrival again for the same item must not spool a second copy. It only logs
        ' that the mail was printed already.
        Raise(item)
        Assert.Single(SpoolLines())
        Assert.Contains("This email has already been printed", Output.ToString())
    End Sub

    <Fact>
    Public Sub StorageItemIsRefusedWithErrorThenReady()
        Settings("PrintEmailWanted=1")
        Start()
        Dim item As New Outlook.StorageItem(Engine.olApp.Session.Store)
        Engine.Inbox.Items.Add(item)
        Raise(item)
        ' The error status line must name the type, and the very next output line must return to
        ' Ready. A refused item never reaches Done.
        Assert.Matches("Status:Error; [^\n]*Not Support type: StorageItem *\r?\n[^\n]*Status:Ready", Output.ToString())
        Assert.DoesNotContain("Status:Done", Output.ToString())
        Assert.Empty(SpoolLines())
    End Sub

    ' faulty.eml: broken.docx (not a Word file), data.dat (not ASCII) and notes.dat (ASCII).
    <Fact>
    Public Sub FailedPrintGivesFailureCategoryAndUnread()
        ' Excepting *.dat leaves only broken.docx, which fails to print.
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.*", "ExceptionsList=*.dat", "PrintFailureCategory=Failed")
        Start()
        ' The mail starts read and uncategorised, so the asserts show that the module itself set
        ' Failed and unread.
        Dim item = Arrive("faulty.eml", Sub(m)
                                            m.UnRead = False
                                            m.Categories = Nothing
                                        End Sub)
        Assert.Empty(SpoolLines())
        Assert.Equal("Failed", item.Categories)
        Assert.True(item.UnRead)
    End Sub

    <Fact>
    Public Sub DatThatIsNotAsciiIsRefused()
        ' With .docx excepted, both .dat files are candidates. Only the ASCII notes.dat prints,
        ' through Word, and data.dat is logged as refused.
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.*", "ExceptionsList=*.docx")
        Start()
        Arrive("faulty.eml")
        Assert.Equal(1, Printed("Word", "notes(-\d+)?\.dat"))
        Assert.Single(SpoolLines())
        Assert.Contains("Dat File is not Acsii data", LogSince())
    End Sub

    <Fact>
    Public Sub AttachmentWhoseNameIsTakenIsSavedUnderANewName()
        ' A file already sitting at a.pdf in the temp folder forces the attachment to be saved as
        ' a-N.pdf. The existing file's text must stay unchanged.
        Dim taken As String = Path.Combine(Path.GetTempPath(), "a.pdf")
        File.WriteAllText(taken, "someone else's")
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=a.pdf")
        Start()
        Arrive("types.eml")
        Assert.Equal(1, Printed("PrintHelperGnostice", "a-\d+\.pdf"))
        Assert.Equal("someone else's", File.ReadAllText(taken))
    End Sub

    <Fact>
    Public Sub MacroEnabledWorkbookIsPrintedWithMacrosOff()
        ' An .xlsm is a zip, and the vbaProject.bin entry is what marks it as holding macros.
        ' PrintXLS is called directly, without Start.
        Dim book As String = Path.Combine(Spool, "macros.xlsm")
        Using zip As ZipArchive = ZipFile.Open(book, ZipArchiveMode.Create)
            zip.CreateEntry("xl/vbaProject.bin")
        End Using
        Assert.True(New CPrintItem().PrintXLS(book))
        Assert.DoesNotContain("macros=", Assert.Single(SpoolLines()))
    End Sub

    <Fact>
    Public Sub MailInAZipIsPrintedWithItsOwnAttachments()
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.*")
        Start()
        Dim zipped As New MemoryStream()
        ' leaveOpen is True because disposing the archive writes its directory into the stream,
        ' and the stream must still be readable for ToArray afterwards.
        Using zip As New ZipArchive(zipped, ZipArchiveMode.Create, True)
            zip.CreateEntryFromFile(Data("html.eml"), "menu.eml")
        End Using
        Dim item As Outlook.MailItem = Engine.olApp.CreateItem(Outlook.OlItemType.olMailItem)
        item.Attachments.Add(New Outlook.Attachment With {.FileName = "menu.zip", .Data = zipped.ToArray()})
        Engine.Inbox.Items.Add(item)
        Raise(item)
        ' The zip is unpacked and the mail inside has its own html attachment printed by Word. The
        ' single spool line shows that the zip and the mail itself are not printed separately.
        Assert.Equal(1, Printed("Word", "page(-\d+)?\.html"))
        Assert.Single(SpoolLines())
    End Sub

    ' A mail arrives (a timer's tick, pumped while the module waits) during a print request: each
    ' keeps its own result.
    <Fact>
    Public Sub MailArrivingWhileAPrintRequestWaitsKeepsEachResult()
        Settings("PrintAttachmentsWanted=1", "FilterAttachmentsText=*.docx", "PrintFailureCategory=Failed")
        Start()
        Dim item As Outlook.MailItem = Nothing
        ' A Windows Forms timer ticks only while messages are pumped. Stopping it first makes the
        ' mail arrive just once, during the wait inside YSSendMessage.
        Dim tick As New Timer With {.Interval = 1}
        AddHandler tick.Tick, Sub()
                                  tick.Stop()
                                  item = Arrive("faulty.eml")
                              End Sub
        tick.Start()
        ' The print request must still return "True" even though the nested mail's print failed.
        Assert.Equal("True", TheModule.YSSendMessage("Print:" & Data("sample.pdf")))
        Assert.Equal("Failed", item.Categories)
        Assert.Equal(1, Printed("PrintHelperGnostice", "sample\.pdf"))
    End Sub

    <Fact>
    Public Sub PrintWithOutlookPrintsTheMailByOutlookAndHtmlByWordToPdf()
        ' The mail body goes to Outlook's own printing, while the html attachment becomes a pdf
        ' that the Gnostice helper prints, giving two spool lines.
        Settings("PrintEmailWanted=1", "PrintWithOutlook=1", "PrintAttachmentsWanted=1", "FilterAttachmentsText=*.html")
        Start()
        Arrive("html.eml")
        Assert.Equal(1, Printed("Outlook", ".*"))
        Assert.Equal(1, Printed("PrintHelperGnostice", "page(-\d+)?\.pdf"))
        Assert.Equal(2, SpoolLines().Length)
    End Sub
End Class
