Imports System.Runtime.InteropServices
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports System.Drawing.Printing
Imports System.IO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Redemption
Imports C1.C1Zip

Namespace AutoPrintShared
''' <summary>
''' Prints an Outlook message and its attachments without user interaction. PrintItem is the entry
''' point and reads its inputs from ProcessInfo. The message body goes through Outlook's own
''' printing or is saved as MHTML and printed by Word. Each attachment is saved to the temp folder
''' and routed by extension: Word, Excel, PowerPoint and Publisher print through Office interop,
''' while PDFs, images and some HTML go to an external PrintHelper process through an XML request
''' file. Embedded emails and zip archives recurse back into this class. The Windows default printer
''' is recorded at the start and put back on every exit path.
''' </summary>
Public Class CPrintItem
    ''' <summary>
    ''' The What-to-Print choices. They are consulted only when ProcessInfo.PrintEverything is
    ''' False: the email flag decides whether the body prints, and the attachments flag plus the
    ''' filter pattern decide each attachment in CheckPrintAttachmentsWanted.
    ''' </summary>
    Public Structure Options
        Dim WhatToPrintEmailWanted As Boolean
        Dim WhatToPrintAttachmentsWanted As Boolean
        ''' <summary>
        ''' Pattern handed to YSUtil_CompareFilter together with the attachment's file name. A
        ''' nonzero result from that call counts as a match, so the attachment prints.
        ''' </summary>
        Dim WhatToPrintAttachmentsFilter As String
    End Structure

    ''' <summary>
    ''' Shared state carried in the public ProcessInfo field. Before calling PrintItem, a caller
    ''' fills TheOptions, PrintEverything, RDOMail, olApp and RdoSession. PrintItem and the Print*
    ''' helpers then write success, HasBeenPrinted, PrintFileName and AttachmentEmail back into the
    ''' same instance, so one CPrintItem handles one print run at a time.
    ''' </summary>
    Public Structure PassProcessStruct
        Dim TheOptions As Options 'What we want to print.
        ''' <summary>
        ''' Input of PrintPDF, which takes no parameters. Every path that prints a PDF (PDF
        ''' attachments, zipped PDFs and HTML converted to PDF in PrintHTML) assigns this field
        ''' immediately before calling PrintPDF. A stale value would print the previous file again.
        ''' </summary>
        Dim PrintFileName As String
        Dim Engine As IEngineAPI
        Dim olApp As Outlook.Application
        ''' <summary>
        ''' Used to wrap newly created Outlook items as RDOMail for embedded emails, and in
        ''' FetchMailboxOwnerName to get the current user's name.
        ''' </summary>
        Dim RdoSession As RDOSession
        Dim RDOMail As RDOMail         'This is where we dropped the stuff we got. If rdoMail is nothing we know where to get it.
        ''' <summary>
        ''' When True, the body and every attachment are wanted regardless of TheOptions. The
        ''' ExceptionsList setting is still checked afterwards and can still drop an attachment.
        ''' </summary>
        Dim PrintEverything As Boolean
        Dim LangStrings As Dictionary(Of String, String)
        ''' <summary>
        ''' Set to the final result on the normal path of PrintItem. It is set to True when the
        ''' email filters reject the item. ErrorHandler leaves it untouched.
        ''' </summary>
        Dim success As Boolean
        ''' <summary>
        ''' Written after each print attempt, so the value left at the end belongs to the last
        ''' attachment or body tried. For images, PowerPoint, PDF and Publisher files it is set True
        ''' whatever the helper returned, so it records an attempt rather than a confirmed print.
        ''' </summary>
        Dim HasBeenPrinted As Boolean
        Dim PrintPDF As Boolean
        ''' <summary>
        ''' Holds the RDOMail built from an embedded .msg/.eml/.tnef attachment while
        ''' PrintItemAttachment prints it.
        ''' </summary>
        Dim AttachmentEmail As RDOMail
        Dim ErrorText As String
    End Structure   'These are things that get passed to the process from one to another

    ''' <summary>
    ''' Releases what the class holds. On Error Resume Next lets every step run even if Word or the
    ''' PDF object has already gone. Word is quit and released only when it has no open documents;
    ''' otherwise the reference is just dropped and that Word instance keeps running.
    ''' </summary>
    Private Sub Terminate()
        On Error Resume Next
        If Me.m_myWordApp IsNot Nothing Then
            If Me.m_myWordApp.Documents.Count = 0 Then

                Me.m_myWordApp.Quit(False)
                YSUtil_DestroyComObject(Me.m_myWordApp)
                Me.WriteToLog("Terminate", "Released Word App")
            End If
            Me.m_myWordApp = Nothing
        End If
        Me.m_ie = Nothing

        ' m_printPDF is late-bound, so FinishPrinting is resolved at run time. It is called before
        ' the reference is dropped.
        If Not Me.m_printPDF Is Nothing Then
            Me.m_printPDF.FinishPrinting()
            Me.m_printPDF = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Public way to run Terminate. Call it once the last PrintItem of a session has returned.
    ''' </summary>
    Public Sub Dispose()
        Terminate()
    End Sub

    Private m_tempPath As String
    Private Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF
    ''' <summary>
    ''' Recipient Type value for a To recipient. CheckEmailFilters compares only recipients of this
    ''' type against the To filter, so CC and BCC addresses never match.
    ''' </summary>
    Private Const MAPI_TO As Integer = &H1
    ''' <summary>
    ''' ShellExecute returns a value of 32 or below on failure. GetFileError turns these codes, and
    ''' ERROR_BAD_FORMAT below, into message text for the default-print-verb path.
    ''' </summary>
    Private Const SE_ERR_FNF As Integer = 2
    Private Const SE_ERR_PNF As Integer = 3
    Private Const SE_ERR_ACCESSDENIED As Integer = 5
    Private Const SE_ERR_OOM As Integer = 8
    Private Const SE_ERR_DLLNOTFOUND As Integer = 32
    Private Const SE_ERR_SHARE As Integer = 26
    Private Const SE_ERR_ASSOCINCOMPLETE As Integer = 27
    Private Const SE_ERR_DDETIMEOUT As Integer = 28
    Private Const SE_ERR_DDEFAIL As Integer = 29
    Private Const SE_ERR_DDEBUSY As Integer = 30
    Private Const SE_ERR_NOASSOC As Integer = 31
    Private Const ERROR_BAD_FORMAT As Integer = 11
    ''' <summary>
    ''' Late-bound PDF printing object. Only Terminate touches it, calling FinishPrinting and then
    ''' releasing it.
    ''' </summary>
    Private m_printPDF As Object
    ''' <summary>
    ''' Registry value names under the AutoPrint section that AddBasicPageNumbers reads to place
    ''' page numbers on printed emails.
    ''' </summary>
    Public Const m_prefPageNumberPosition As String = "PageNumberPosition"
    Public Const m_prefPageNumberAlignment As String = "PageNumberAlignment"
    ''' <summary>
    ''' The single shared state record described on PassProcessStruct. Because it is one field,
    ''' nested calls such as PrintItemAttachment and PrintZip overwrite the same PrintFileName and
    ''' HasBeenPrinted.
    ''' </summary>
    Public ProcessInfo As New PassProcessStruct
    ''' <summary>
    ''' Default printer name captured by StoreDefaultPrinter at the start of PrintItem and compared
    ''' in RestoreDefaultPrinter. An empty value makes RestoreDefaultPrinter do nothing.
    ''' </summary>
    Private m_originalDefaultPrinter As String
    ''' <summary>
    ''' The one Word instance used by PrintDOC, ChangeMargins, PrependAccountName and PrintHTML.
    ''' OpenWord creates it and CloseWord quits it and sets it to Nothing, so each PrintDOC call
    ''' runs in a freshly started Word. ChangeMargins and PrependAccountName work only while it is
    ''' open.
    ''' </summary>
    Private m_myWordApp As Word.Application
    ''' <summary>
    ''' Declared WithEvents. Within this class it is only cleared in Terminate.
    ''' </summary>
    Private WithEvents m_ie As WebBrowser

    ''' <summary>
    ''' Win32 declarations. The "A" aliases select the ANSI entry points, so the String arguments
    ''' are marshalled as ANSI text.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        Friend Declare Function GetTickCount Lib "kernel32" () As Int32
        Friend Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer
        ''' <summary>
        ''' Used two ways: with the "print" verb for attachment types not handled elsewhere, and
        ''' with "Open" to launch the PrintHelper executables with a request file as the parameter.
        ''' </summary>
        Friend Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        ''' <summary>
        ''' bufferSize is in/out: it passes the capacity of the StringBuilder in and receives the
        ''' size the API needed.
        ''' </summary>
        Friend Declare Function GetDefaultPrinter Lib "winspool.drv" Alias "GetDefaultPrinterA" (ByVal szPrinter As System.Text.StringBuilder, ByRef bufferSize As Integer) As Boolean
        Friend Declare Function SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal szPrinter As String) As Boolean
    End Class

    ''' <summary>
    ''' Prints ProcessInfo.RDOMail following the settings and What-to-Print options. Steps: record
    ''' the default printer, apply the sender/subject/address/To filters, print the body when
    ''' wanted, then save each real, non-OLE attachment under a unique temp name and print it with
    ''' the handler for its extension. The return value and ProcessInfo.success carry the outcome of
    ''' the last print attempted. A body failure returns False before any attachment is tried. An
    ''' attachment failure only skips that attachment.
    ''' </summary>
    Public Function PrintItem() As Boolean
        'This is where we have our print routine. It is generic so it can handle a file name or an
        'rdoMail object. This will handle all the different file extensions by having a select case here.

        PrintItem = False

        Dim myAttachment As Redemption.RDOAttachment
        Dim Icount As Integer
        Dim futureFileName As String
        Dim printWordDoc As Boolean
        Dim filecopy As String
        Dim x As Integer
        Dim attachmentPath As String

        Dim myDestFileName As String = String.Empty
        Dim myBodyFormat As String
        Dim printOutlookMessage As Boolean

        'At this point we know if we need to capture the incoming stream (ProcessInfo.RDOMail) or not.

        On Error GoTo ErrorHandler
        ' Recording the printer first means every exit below (filter reject, body failure, normal
        ' end, ErrorHandler) can call RestoreDefaultPrinter against a known original.
        StoreDefaultPrinter()      'One of the first things we will do at printtime is store what the default printer is SO, we can reset it before we exit...

        ' Progress marker shown in the ErrorHandler message so a failure can be located. The
        ' values are labels, not a sequence, and some repeat.
        Dim lc_where As Integer
        lc_where = 1
        myBodyFormat = ""
        printOutlookMessage = False
        ' A Nothing item is only logged here. The first later member call on it raises, and that
        ' error lands in ErrorHandler, or in CheckEmailFilters' own handler when filtering is on.
        If ProcessInfo.RDOMail Is Nothing Then
            Me.WriteToLog("PrintItem", "Print Candidate: Nothing")
        Else
        End If

        'BEGIN
        'This is the code that is relevant to the CheckEmailFilters block.
        Dim bFilterEnabled As String
        ' The CBool result is stored in a String and compared back with True through VB
        ' conversion. A missing value reads "False", so filtering stays off unless it has been
        ' switched on.
        bFilterEnabled = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterEnabled", "False"))

        If bFilterEnabled = True Then
            ' A message rejected by the filters counts as handled, not failed: PrintItem returns
            ' True and success is True without printing anything. Because CheckEmailFilters
            ' returns False when it hits an error, an error there also ends up on this path.
            If Not CheckEmailFilters(ProcessInfo.RDOMail) Then
                PrintItem = True 'This sender is not one of our preapproved senders/subjects...
                RestoreDefaultPrinter()
                ProcessInfo.success = True
                Exit Function
            End If
        End If
        'END
        lc_where = 4
        ' printOutlookMessage first means "the body is wanted". From here on it is reused to hold
        ' the result of the most recent print, and its final value becomes the return value.
        If ProcessInfo.PrintEverything Then
            printOutlookMessage = True
        Else
            printOutlookMessage = ProcessInfo.TheOptions.WhatToPrintEmailWanted
        End If
        lc_where = 6
        If printOutlookMessage Then   'If we want to print all this then print all this..

            lc_where = 8
            ' A nonzero PrintWithOutlook setting hands the body to Outlook's own printing through
            ' RDO PrintOut. That route adds no mailbox heading, page numbers, margins or retry,
            ' and printOutlookMessage is simply left True.
            Dim iPrintWithOutlookSetting As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintWithOutlook", 0)

            If iPrintWithOutlookSetting <> 0 Then  'we use Outlook to print the mail item now if possible.

                ProcessInfo.RDOMail.PrintOut()
                printOutlookMessage = True
            Else
                'We do not use Outlook to print the mail item.

                lc_where = 120
                ' Any file already at the temp name is removed before the extension is swapped, so
                ' the name can be reused for the saved copy.
                myDestFileName = YSUtil_GetTempFileName("AutoPrint") 'Make this go to the printer....
                lc_where = 121

                Me.MyDeleteFile(myDestFileName)

                'Saving in HTML is a consistent way to save rich e-mail, while allowing embedded images. Still need to preserve RTF original format to avoid formatting errors

                lc_where = 122
                ' Only the ".tmp" part is replaced. A name like X.tmp becomes X.mhtml, and a name
                ' without ".tmp" is left unchanged.
                myDestFileName = myDestFileName.Replace(".tmp", ".mhtml")
                Dim FileFormat As Redemption.rdoSaveAsType
                ' MHTML with addresses puts the From/To header lines and the embedded images into
                ' a single file that Word can open and print.
                FileFormat = Redemption.rdoSaveAsType.olMHTMLWithAddresses

                Dim mailboxOwnerName As String

                'Other address types (e.g. SMTP, X500, etc.) will be cleaned up by RDO on IItem.SaveAs() call

                WriteToLog("PrintItem", "Preparing recipient names and email addresses")

                'Saving output to MHTML
                On Error Resume Next
                ' Under Resume Next, SaveAs does not jump to ErrorHandler, so Err.Number can be
                ' tested. On failure the file is saved again as plain HTML, and the extension is
                ' switched to .html so it matches that format.
                lc_where = 124
                Err.Clear()
                ProcessInfo.RDOMail.SaveAs(myDestFileName, FileFormat)
                If Err.Number <> 0 Then
                    'we save the email in plain HTML as a fall-back
                    Err.Clear()
                    myDestFileName = myDestFileName.Replace(".mhtml", ".html")
                    ProcessInfo.RDOMail.SaveAs(myDestFileName, Redemption.rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If
                ' Restores normal error routing, so later failures reach ErrorHandler instead of
                ' being silently skipped.
                On Error GoTo ErrorHandler

                lc_where = 125
                ' The name of the mailbox that owns the message. PrintDOC prints it as a bold
                ' heading above the body, and an empty name leaves the heading out.
                mailboxOwnerName = FetchMailboxOwnerName(ProcessInfo.RDOMail)

                lc_where = 126
                Dim useWordDoc As Boolean = True
                ' useWordDoc = True tells PrintDOC to use the email's own page and printer
                ' settings and to add the owner heading and page numbers. If the first attempt
                ' fails, it is tried once more; since each PrintDOC call quits Word at the end,
                ' the retry starts a fresh Word instance.
                printOutlookMessage = PrintDOC(myDestFileName, useWordDoc, mailboxOwnerName)

                If Not printOutlookMessage Then   'Try again..
                    WriteToLog("PrintItem", "Retry Print")
                    printOutlookMessage = PrintDOC(myDestFileName, useWordDoc, mailboxOwnerName)
                    If Not printOutlookMessage Then
                        WriteToLog("PrintItem", "Retry Print Error")
                        ProcessInfo.HasBeenPrinted = False
                    Else
                        ProcessInfo.HasBeenPrinted = True
                    End If
                Else
                    ProcessInfo.HasBeenPrinted = True
                End If

                myBodyFormat = ProcessInfo.RDOMail.BodyFormat.ToString()
            End If

            ' After a successful body print, Pause waits until the temp copy is released and then
            ' deletes it. If the body fails, the function returns False here and no attachment is
            ' tried.
            If printOutlookMessage Then
                lc_where = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myBodyFormat & " format)")
                ' On the Outlook PrintOut route myDestFileName is still empty. File.Exists("") is
                ' False, so Pause just waits the fixed PauseForSeconds delay and deletes nothing.
                Pause(myDestFileName)

            Else
                PrintItem = False
                RestoreDefaultPrinter()
                Exit Function
            End If
        End If    'If printOutlookMessage Then

        lc_where = 20
        'Now if we have Attachments preset in to print then...

        Dim attachments As ElnetoShared.CRealAttachments
        ' CRealAttachments decides which attachments count as real. Section and olApp are set
        ' before Count runs, and Item is then read with indices 0 through Count-1.
        attachments = New ElnetoShared.CRealAttachments
        attachments.Section = "AutoPrint"
        attachments.olApp = Me.ProcessInfo.olApp
        lc_where = 21
        Dim attachmentsCount As Integer = attachments.Count(ProcessInfo.RDOMail)

        lc_where = 22
        WriteToLog("PrintItem", "Number Of Real Attachments: " & attachmentsCount)

        If attachmentsCount > 0 Then
            lc_where = 24
            Dim strPath As String
            ' The file name is appended straight to this folder path, with no separator added
            ' here.
            strPath = YSUtil_GetUserTempFolder(False)

            lc_where = 26
            For Icount = 0 To attachmentsCount - 1
                lc_where = 28
                myAttachment = attachments.Item(Icount)
                lc_where = 30
                ' VB evaluates this as (Type = olOLE) = False, so only non-OLE attachments go on.
                ' OLE attachments drop through to the release at the end of the loop.
                If myAttachment.Type = Redemption.rdoAttachmentType.olOLE = False Then

                    lc_where = 32
                    ' FileName is preferred. DisplayName is used only when FileName is empty.
                    If myAttachment.FileName <> "" Then
                        futureFileName = myAttachment.FileName
                    Else
                        futureFileName = myAttachment.DisplayName
                    End If
                    ' Reduces the name to its last path component so the saved copy stays directly
                    ' inside the temp folder. For example, "..\x\a.pdf" becomes "a.pdf".
                    futureFileName = GetAttachmentLeafName(futureFileName)

                    'This is the new proposed file name in the temp directory...
                    attachmentPath = strPath & futureFileName

                    lc_where = 34
                    ' The extension is taken after the last dot of the whole path:
                    ' "C:\T\Report.Final.pdf" gives "PDF". With no dot, iDot is 0, Mid returns the
                    ' whole path, nothing in the type chain matches it, and the attachment goes to
                    ' the default print verb.
                    Dim iDot As Integer = InStrRev(attachmentPath, ".")
                    Dim myFileExt As String = Mid(attachmentPath, iDot + 1)
                    Dim strExt As String = UCase(myFileExt)

                    Dim PrintAttachThisTime As Boolean
                    ' PrintEverything skips the What-to-Print check. Otherwise the full leaf name
                    ' (not only the extension) is matched against the attachment filter.
                    If ProcessInfo.PrintEverything Then
                        PrintAttachThisTime = True
                    Else
                        'we want to print only items what we want to print (What to Print dlbox)
                        PrintAttachThisTime = CheckPrintAttachmentsWanted(futureFileName)
                    End If

                    'Check if we must skip the printing of this attachment (based on Exceptions list)
                    lc_where = 35
                    ' Read again for every attachment. A match in the exceptions list turns the
                    ' attachment off even when PrintEverything is True.
                    Dim exceptionsList As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "ExceptionsList", "")

                    If exceptionsList <> "" Then
                        'Check if the current filename is part of the Exceptions list
                        Dim attachmentHasException As Boolean = CheckForExceptions(futureFileName, exceptionsList)
                        If attachmentHasException Then
                            PrintAttachThisTime = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & exceptionsList)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & PrintAttachThisTime)

                    If PrintAttachThisTime Then
                        attachmentPath = strPath + futureFileName 'This is the path and name of the file for the attachment.

                        'Now if it exists then we already have a Temp file with this name so lets get a different one...
                        filecopy = attachmentPath

                        ' Makes sure the save does not collide with an existing temp file. x
                        ' belongs to the whole method and starts at 0 without being reset per
                        ' attachment. So if "a.pdf" exists the save goes to "a-0.pdf", and if that
                        ' exists too, "a-1.pdf"; a later collision in the same call continues from
                        ' the current x.
                        Do While Dir(filecopy) <> "" 'While File exists

                            Dim ourPosition As Integer
                            ourPosition = InStrRev(attachmentPath, ".")  'Find last . in path
                            If ourPosition = 0 Then
                                filecopy = attachmentPath & "-" & x 'Add a "-#" to the end of the file
                            Else
                                Dim LeftString As String = Mid(attachmentPath, 1, ourPosition - 1)
                                Dim RightString As String = Mid(attachmentPath, ourPosition, Len(attachmentPath) - ourPosition + 1)
                                filecopy = LeftString & "-" & x & RightString  'Add "-x" before file extension
                            End If
                            x = x + 1 'Hopefully we never get to 9999 of these in the temp directory folder....
                        Loop

                        attachmentPath = filecopy 'Lets assume we will save it to a file no matter what.....

                        ' The attachment is written to the unique path. A failure here goes to
                        ' ErrorHandler, which ends the whole call, so the remaining attachments
                        ' are not tried.
                        myAttachment.SaveAsFile(attachmentPath) 'Save the attachment in the temp directory..

                        lc_where = 36
                        printWordDoc = True
                        WriteToLog("CheckEmailFilters", "Printing attachment " & Icount & ": " & attachmentPath)

                        'THIS IS WHERE WE PRINT THE IMAGE AS OPPOSED TO AN ATTACHMENT
                        If IsImage(strExt) Then 'we have an image
                            ' Images go to the PrintHelper through PrintImage. HasBeenPrinted is
                            ' set True even if the submission failed.
                            lc_where = 38
                            printOutlookMessage = PrintImage(attachmentPath)
                            ProcessInfo.HasBeenPrinted = True
                            If printOutlookMessage Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                            End If

                        ElseIf UCase(strExt) = "HTML" Or UCase(strExt) = "HTM" Or UCase(strExt) = "MHT" Or UCase(strExt) = "MHTML" Or UCase(strExt) = "XML" Or UCase(strExt) = "TXT" Then

                            ' HTML, MHT, XML and TXT: with PrintWithOutlook at 0, Word prints them
                            ' through PrintDOC with email = False (no heading or page numbers) and
                            ' one retry. Otherwise PrintHTML runs, which in that setting converts
                            ' the file to PDF in Word and prints it through PrintPDF.
                            lc_where = 40
                            Dim iPrintWithOutlookSetting As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintWithOutlook", 0)
                            If iPrintWithOutlookSetting = 0 Then

                                'We do not use Outlook to print the mail item.
                                printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                ProcessInfo.HasBeenPrinted = printOutlookMessage
                                If Not printOutlookMessage Then
                                    WriteToLog("PrintItem", "Retry Print")
                                    printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                    ProcessInfo.HasBeenPrinted = printOutlookMessage
                                    If Not printOutlookMessage Then
                                        WriteToLog("PrintItem", "Retry Print Error")
                                    End If
                                End If
                            Else

                                'We use Outlook to print the HTML body now.
                                printOutlookMessage = PrintHTML(attachmentPath)
                                ProcessInfo.HasBeenPrinted = printOutlookMessage

                            End If

                        Else

                            ' Word-family types, including RTF and DAT. A DAT file goes to Word
                            ' only when GetFileTextUnicode returns False, meaning ASCII only.
                            ' Otherwise a message box is shown and printOutlookMessage keeps
                            ' whatever the previous step left in it.
                            If UCase(strExt) = "DOC" Or UCase(strExt) = "DOCM" Or UCase(strExt) = "DOCX" Or UCase(strExt) = "DOTX" Or UCase(strExt) = "DOT" Or UCase(strExt) = "RTF" Or UCase(strExt) = "DAT" Or UCase(strExt) = "DOTM" Then
                                'PRINT WORD DOCUMENT

                                If UCase(strExt) = "DAT" Then

                                    If GetFileTextUnicode(attachmentPath) = False Then
                                        printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                        If Not printOutlookMessage Then   'Try again..
                                            WriteToLog("PrintItem", "Retry Print")
                                            printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                            If Not printOutlookMessage Then
                                                WriteToLog("PrintItem", "Retry Print Error")
                                                ProcessInfo.HasBeenPrinted = False
                                            Else
                                                ProcessInfo.HasBeenPrinted = True
                                            End If
                                        Else
                                            ProcessInfo.HasBeenPrinted = True
                                        End If

                                    Else
                                        YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "AutoPrint.PrintItem")
                                    End If
                                Else

                                    printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                    If Not printOutlookMessage Then   'Try again..
                                        WriteToLog("PrintItem", "Retry Print")
                                        printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                        If Not printOutlookMessage Then
                                            WriteToLog("PrintItem", "Retry Print Error")
                                            ProcessInfo.HasBeenPrinted = False
                                        Else
                                            ProcessInfo.HasBeenPrinted = True
                                        End If
                                    Else
                                        ProcessInfo.HasBeenPrinted = True
                                    End If

                                End If
                            Else
                                ' Excel-family types, including CSV. Here HasBeenPrinted follows
                                ' PrintXLS's actual result.
                                If UCase(strExt) = "XLS" Or UCase(strExt) = "CSV" Or UCase(strExt) = "XLSM" Or UCase(strExt) = "XLSX" Or UCase(strExt) = "XLTX" Or UCase(strExt) = "XLTM" Then   'Print XLS
                                    printOutlookMessage = PrintXLS(attachmentPath)
                                    ProcessInfo.HasBeenPrinted = printOutlookMessage
                                Else
                                    If UCase(strExt) = "PPT" Or UCase(strExt) = "PPTX" Or UCase(strExt) = "PPTM" Or UCase(strExt) = "POTX" Or UCase(strExt) = "POTM" Or UCase(strExt) = "PPAM" Or _
                                        UCase(strExt) = "PPSX" Or UCase(strExt) = "PPSM" Or UCase(strExt) = "PPS" Or UCase(strExt) = "POT" Then   'Print PowerPoint PPT
                                        ' PowerPoint exports the presentation to PDF and hands
                                        ' that PDF to the PrintHelper. HasBeenPrinted is set True
                                        ' whatever the outcome.
                                        printOutlookMessage = PrintPPT(attachmentPath)
                                        ProcessInfo.HasBeenPrinted = True
                                        lc_where = 32
                                    Else
                                        If UCase(strExt) = "PDF" Then
                                            ' PrintFileName must be assigned before PrintPDF,
                                            ' which reads the path only from ProcessInfo.
                                            ProcessInfo.PrintFileName = attachmentPath
                                            printOutlookMessage = PrintPDF()
                                            ProcessInfo.HasBeenPrinted = True
                                        Else
                                            If UCase(strExt) = "PUB" Then   'Print Publisher
                                                ' Publisher files print through Publisher interop
                                                ' with the non-email printer settings.
                                                printOutlookMessage = PrintPub(attachmentPath)
                                                ProcessInfo.HasBeenPrinted = True
                                            Else
                                                If UCase(strExt) = "ZIP" Then   'Print a zip file.
                                                    ' PrintZip extracts the archive and prints each
                                                    ' entry itself, setting HasBeenPrinted per entry.
                                                    ' That is why HasBeenPrinted is not set here.
                                                    printOutlookMessage = PrintZip(attachmentPath, ProcessInfo.PrintEverything)
                                                Else
                                                    If UCase(strExt) = "MSG" Or UCase(strExt) = "EML" Or UCase(strExt) = "TNEF" Then
                                                        'Create a new email to host the embedded email
                                                        lc_where = 46
                                                        ' A blank Outlook mail item is created as a host for
                                                        ' the embedded message and wrapped as RDOMail.
                                                        ' Import then loads the saved file into it according
                                                        ' to its format, and PrintItemAttachment prints its
                                                        ' body and attachments, recursing again for deeper
                                                        ' levels of nesting.
                                                        Dim myMailItem As Outlook.MailItem = ProcessInfo.olApp.CreateItem(Outlook.OlItemType.olMailItem)
                                                        Dim newEmail As RDOMail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(myMailItem)
                                                        lc_where = 47

                                                        Select Case UCase(strExt)
                                                            Case "MSG"
                                                                newEmail.Import(attachmentPath, Outlook.OlSaveAsType.olMSG)
                                                            Case "EML"
                                                                newEmail.Import(attachmentPath, rdoSaveAsType.olRFC822)
                                                            Case "TNEF"
                                                                newEmail.Import(attachmentPath, rdoSaveAsType.olTNEF)
                                                        End Select

                                                        lc_where = 48
                                                        ProcessInfo.AttachmentEmail = newEmail
                                                        printOutlookMessage = PrintItemAttachment(newEmail, ProcessInfo.PrintEverything)

                                                        If printOutlookMessage Then
                                                            WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                                                        End If

                                                        printWordDoc = False

                                                        myMailItem = Nothing
                                                        newEmail = Nothing

                                                    Else    'We will assume that it is something we can print with the default print verb...
                                                        ' For any other extension, Windows' registered print
                                                        ' verb for that type prints the file, with the
                                                        ' window hidden. A return above 32 only means the
                                                        ' print was handed off to the associated program,
                                                        ' not that output was produced.
                                                        lc_where = 50
                                                        WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & attachmentPath)
                                                        WaitForFile(attachmentPath, "AutoPrint", "Auto Print")

                                                        Const strError As String = "Error occurred.  Reason: "

                                                        Dim myResult As Integer

                                                        'Returns a value greater than 32 if successful
                                                        myResult = SafeNativeMethods.ShellExecute(0, "print", attachmentPath, "", "", vbHide)

                                                        Dim errorMessage As String

                                                        'This is one of those error returns...
                                                        If myResult <= 32 Then
                                                            ' A failure code is shown together with the file
                                                            ' path, and printOutlookMessage keeps its earlier
                                                            ' value.
                                                            errorMessage = strError & GetFileError(myResult) & vbNewLine & _
                                                            "Operating on file: " & attachmentPath
                                                            YSUtil_MsgBox(errorMessage, vbOKOnly, "AutoPrint.CheckEmailFilters")
                                                        Else
                                                            printOutlookMessage = True
                                                            WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                                                        End If

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' A failed attachment is logged and skipped. Continue For jumps past the
                        ' shared release at the end of the loop, so the COM object is released
                        ' here.
                        If printOutlookMessage = False Then 'Sorry we did not work..
                            lc_where = 51
                            'For the WhatToPrint dialog options, if the user selected Attachments only,
                            'and if the print of this attachment failed (e.g. file type not supported, application not present on the computer),
                            'This method will return false, and the attachment item will not be deleted (tagged as print processed),
                            'so it may be deleted or printed manually from outlook by the user.
                            WriteToLog("CheckEmailFilters", "Skipping File: " & attachmentPath)
                            YSUtil_DestroyComObject(myAttachment)
                            myAttachment = Nothing
                            Continue For
                        End If

                        lc_where = 52

                        If printWordDoc = True Then   'there was a doc file attached...

                        End If

                    End If   'If Print Attachment
                End If

                ' Each attachment's COM object is released before the next is fetched, so RDO
                ' objects do not pile up over many attachments.
                YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing

            Next   'Loop around again.

        End If  'If attachmentsCount > 0 Then

        ' The result is the outcome of the last print attempted. For example, if the body prints
        ' and the last wanted attachment fails, the result is False. If the body is not wanted and
        ' no attachment is printed, printOutlookMessage is still False and so is the result.
        PrintItem = printOutlookMessage

        ' The default printer is put back before success is set and the function returns.
        RestoreDefaultPrinter()
        ProcessInfo.success = printOutlookMessage
        Exit Function

' Shows the failing Err.Description with the progress marker, restores the printer and returns
' False. ProcessInfo.success is not updated on this path.
ErrorHandler:     'Error
        Dim myErrString As String = Err.Description

        Dim tempPath As String = YSUtil_GetUserTempFolder(False)
        Dim msg As String = "Error occurred at line " & lc_where & ".  Reason: " & myErrString
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "AutoPrint.PrintItem")
        RestoreDefaultPrinter()

        Exit Function

    End Function

    ''' <summary>
    ''' Prints a file through its shell "print" verb. The file must exist, and one of its registered
    ''' verbs must contain "print" (case-sensitive, so "printto" also counts). Each verb is written
    ''' to the console. Start launches the program hidden and returns True without waiting for it to
    ''' finish. PrintZip stores this Boolean in an Integer, where True becomes -1.
    ''' </summary>
    Private Function ProcessStartPrint(ByRef fn As String, ByRef Hidden As Boolean) As Boolean
        Dim myPath As String = String.Empty
        Dim myFileName As String = String.Empty

        Dim chrDQ As String = Chr(34)

        Dim psi As New ProcessStartInfo(fn)
        Dim p As New Process
        Dim myVerb As Integer
        Dim HasPrintVerb As Boolean = False

        If IO.File.Exists(fn) Then
            myVerb = 0
            For Each verb As String In psi.Verbs
                Console.WriteLine("  {0}. {1}", myVerb.ToString, verb)
                If verb.Contains("print") Then
                    HasPrintVerb = True
                End If
                myVerb = myVerb + 1

            Next

        End If

        If HasPrintVerb = True Then
            ' The directory part from PathParsing becomes the working directory of the launched
            ' print program.
            PathParsing(fn, myPath, myFileName)

            Try
                psi.FileName = fn  'Will need to see if this is fully qualified.
                psi.WorkingDirectory = myPath
                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.Verb = "print"
                psi.UseShellExecute = True
                psi.ErrorDialog = True
                p.StartInfo = psi
                p.Start()

            Catch ex As Exception
                YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "AutoPrint.ProcessStart")
                Return False
            End Try
            Return True
        Else
            YSUtil_MsgBox("Error occurred.  Reason: Print verb is not for this filetype. ", MsgBoxResult.Ok, "AutoPrint.ProcessStart")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Called at the start of PrintItem. The stored name is the value RestoreDefaultPrinter returns
    ''' to later.
    ''' </summary>
    Public Sub StoreDefaultPrinter()
        Me.m_originalDefaultPrinter = GetTheDefaultPrinter()
        WriteToLog("GetDefaultPrinter", "Getting default printer: " & Me.m_originalDefaultPrinter)
    End Sub

    ''' <summary>
    ''' Reads the default printer into a 256-character buffer. The API's Boolean return is not
    ''' checked; if it writes nothing, the empty StringBuilder gives an empty string, which
    ''' RestoreDefaultPrinter treats as "do nothing".
    ''' </summary>
    Private Function GetTheDefaultPrinter() As String
        'returns the name of the default printer.
        'This will return a string value if successful or empty string if not
        On Error GoTo ErrorHandler

        Dim buffer As New Text.StringBuilder(256)
        Dim bufferCount As Integer = buffer.Capacity

        SafeNativeMethods.GetDefaultPrinter(buffer, bufferCount)
        GetTheDefaultPrinter = buffer.ToString
        Exit Function

ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AutoPrint.GetTheDefaultPrinter")
        Exit Function
    End Function
    ''' <summary>
    ''' Sets the default printer back only when both the stored and the current names are non-empty
    ''' and differ. The SetDefaultPrinter result is ignored, so True means no exception occurred,
    ''' not that the printer changed. On an exception a message box is shown and the function
    ''' returns False.
    ''' </summary>
    Public Function RestoreDefaultPrinter() As Boolean
        'returns true if successful.  Return value can be checked for false
        On Error GoTo ErrorHandler
        RestoreDefaultPrinter = False
        Dim currentPrinter As String = GetTheDefaultPrinter()

        If Me.m_originalDefaultPrinter <> "" Then
            If currentPrinter <> "" Then
                If currentPrinter <> Me.m_originalDefaultPrinter Then
                    WriteToLog("SetDefaultPrinter", "Setting default printer back from " & currentPrinter)
                    SafeNativeMethods.SetDefaultPrinter(Me.m_originalDefaultPrinter)
                End If
            End If
        End If
        Return True

ErrorHandler:     'error
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AutoPrint.PrintItem.RestoreDefaultPrinter")
    End Function

    ''' <summary>
    ''' Waits after a print before the temp file is deleted. PauseForSeconds sets how long, and each
    ''' wait step is a 200 ms sleep followed by DoEvents so the UI keeps pumping messages.
    ''' </summary>
    Private Sub Pause(ByVal FilePath As String)

        Dim theCount As Integer = 0
        System.Threading.Thread.Sleep(200)
        Dim PauseTime As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PauseForSeconds", 0)

        Application.DoEvents()

        If System.IO.File.Exists(FilePath) Then
            ' With the file present, the budget is 15 steps per configured second. PauseForSeconds
            ' = 4 gives 60 steps, about 12 seconds, before it gives up and leaves the file in
            ' place. A setting of 0 allows a single check after the first 200 ms step.
            theCount = PauseTime * 15

            Do Until IsDone(FilePath) = True
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
                theCount = theCount - 1
                If theCount <= 0 Then
                    WriteToLog("PrinterPause", "Max timeout hit on " & FilePath)
                    Exit Sub    'Time Out this time...
                End If
            Loop
            ' The file is deleted only after IsDone confirms no other process still holds it.
            Me.MyDeleteFile(FilePath)
        Else
            PauseTime = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PauseForSeconds", 0)
            ' Without the file there is nothing to watch, so it waits a fixed time: 5 steps of 200
            ' ms per configured second. PauseForSeconds = 4 gives 20 steps, exactly 4 seconds; 0
            ' means no wait at all.
            theCount = PauseTime * 5
            Do Until theCount = 0
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
                theCount = theCount - 1
            Loop
            WriteToLog("PrinterPause", "File not found " & FilePath & " running PauseForSeconds")
        End If
    End Sub

    ''' <summary>
    ''' Opening with FileShare.None succeeds only when no other handle to the file is open, so
    ''' success means the printing program has let go of it. Any exception, including a missing file
    ''' or access denied, counts as not done.
    ''' </summary>
    Public Function IsDone(ByVal ThePath As String) As Boolean
        Try
            Dim stream As FileStream = File.Open(ThePath, FileMode.Open, FileAccess.Read, FileShare.None)
            stream.Close()
        Catch ex As IOException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits a path at the last "\" or "/" into a directory that keeps the trailing separator and
    ''' a file name. For example, "C:\t\a.pdf" is scanned from index 9 down, stops at index 4, and
    ''' gives "C:\t\" and "a.pdf". Index 0 is never tested.
    ''' </summary>
    Public Shared Function PathParsing(ByRef Path As String, ByRef strPath As String, ByRef strName As String) As Boolean

        ' strPath will return the Directory of path.
        '  strName will return just the file name of the path. The tricky part is that
        ' both / and \ symbols are used as path separators, and we must find the first one
        ' from the right to the left. This is done by starting at the end and walking
        ' backwards until we find the first one.

        Dim i As Integer
        For i = Len(Path) - 1 To 1 Step -1     'leave off last character as that will always be / or \
            If Path.Substring(i, 1) = "/" Or Path.Substring(i, 1) = "\" Then
                Exit For    'We found it so lets get off this one...
            End If

        Next i

        ' When no separator is found, the For loop leaves i at 0. So "abc" splits into "a" and
        ' "bc", not into an empty directory and "abc".
        strPath = Path.Substring(0, i + 1)
        Try
            strName = Path.Substring(i + 1)
        Catch ex As Exception
            strName = ""
        End Try

        'Now we have the filename and path.....

        Return True

    End Function

    ''' <summary>
    ''' Expects an uppercase extension without the dot, which is what PrintItem and
    ''' PrintItemAttachment pass in.
    ''' </summary>
    Private Function IsImage(ByVal fileExt As String) As Boolean

        Select Case fileExt
            Case "BMP", "EMF", "GIF", "JPEG", "JPG", "PNG", "TIFF", "TIF", "TGA", "TLA", "WBMP", "WMF"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Everything up to the last "\", "/" or ":" is cut off, so "C:a.txt" becomes "a.txt" and
    ''' "x/y/z.doc" becomes "z.doc". Nothing returns "", and "." or ".." also become "", so the
    ''' saved name can never step out of the temp folder.
    ''' </summary>
    Private Function GetAttachmentLeafName(ByVal name As String) As String
        'Keep only the file name part so the attachment is saved directly in the temp folder.
        If name Is Nothing Then Return ""
        Dim lastSeparator As Integer = name.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        If lastSeparator >= 0 Then
            name = name.Substring(lastSeparator + 1)
        End If
        If name.Trim() = "." OrElse name.Trim() = ".." Then
            name = ""
        End If
        Return name
    End Function

    ''' <summary>
    ''' Maps a ShellExecute failure code to readable text. Codes not listed, such as 0, produce
    ''' "Unknown error: 0".
    ''' </summary>
    Private Function GetFileError(ByVal result As Integer)
        Dim errorMessage As String

        Select Case result
            Case SE_ERR_FNF
                errorMessage = "File not found"
            Case SE_ERR_PNF
                errorMessage = "Path not found"
            Case SE_ERR_ACCESSDENIED
                errorMessage = "Access Denied"
            Case SE_ERR_OOM
                errorMessage = "Out of memory"
            Case SE_ERR_DLLNOTFOUND
                errorMessage = "DLL not found"
            Case SE_ERR_SHARE
                errorMessage = "A sharing violation occurred"
            Case SE_ERR_ASSOCINCOMPLETE
                errorMessage = "Incomplete or invalid file association"
            Case SE_ERR_DDETIMEOUT
                errorMessage = "DDE Time out"
            Case SE_ERR_DDEFAIL
                errorMessage = "DDE transaction failed"
            Case SE_ERR_DDEBUSY
                errorMessage = "DDE busy"
            Case SE_ERR_NOASSOC
                errorMessage = "No association for file extension"
            Case ERROR_BAD_FORMAT
                errorMessage = "Invalid EXE file or error in EXE image"
            Case Else
                errorMessage = "Unknown error: " & CStr(result)
        End Select

        Return errorMessage
    End Function

    ''' <summary>
    ''' Decides whether one attachment is wanted under the What-to-Print options. If attachments are
    ''' not wanted at all it returns False without looking at the filter. Otherwise the whole file
    ''' name is compared with WhatToPrintAttachmentsFilter, and any nonzero result from
    ''' YSUtil_CompareFilter means print.
    ''' </summary>
    Private Function CheckPrintAttachmentsWanted(ByVal fileExt As String) As Boolean
        Dim PrintAttachmentsWanted As Boolean
        Dim PrintAttachments As String
        PrintAttachmentsWanted = ProcessInfo.TheOptions.WhatToPrintAttachmentsWanted
        WriteToLog("CheckPrintAttachmentsWanted", "PrintAttachmentsWanted: " & PrintAttachmentsWanted)

        Dim iFilterMatch As Integer

        If PrintAttachmentsWanted = True Then
            PrintAttachments = (ProcessInfo.TheOptions.WhatToPrintAttachmentsFilter)

            Dim firstChar As String = Left(fileExt, 1)

            If firstChar <> "." Then   'Add a "." to the beginning of fileExt
                firstChar = "."
            Else
                firstChar = ""
            End If
            iFilterMatch = YSUtil_CompareFilter(fileExt, PrintAttachments)
            WriteToLog("CheckPrintAttachmentsWanted", "FilterAttachmentsText comparison: " & PrintAttachments & " vs " & fileExt & " = " & CStr(iFilterMatch) & " (False = 0, anything else True)")
            If iFilterMatch <> 0 Then
                PrintAttachmentsWanted = True
            Else
                PrintAttachmentsWanted = False
            End If

        End If
        Return PrintAttachmentsWanted

    End Function

    Private Function CheckForExceptions(ByVal attachmentName As String, ByVal exceptionsList As String) As Boolean
        On Error GoTo ErrorHandler

        CheckForExceptions = False

        'Populate the keywords object with the Exceptions list
        Dim keywords As CKeywords = New CKeywords
        ' The exceptions list is split on semicolons, so "a.pdf;b.doc" is two phrases. Each phrase
        ' is compared with the file name in turn, and the first nonzero match returns True. An
        ' error shows a message and leaves the result False, so the attachment is not excluded.
        keywords.KeywordListDelimiter = ";"
        keywords.KeywordList = exceptionsList

        'Compare each Exception filter against the attachment file name
        Dim i As Integer
        Dim filter As String
        Dim iFilterMatch As Integer
        For i = 0 To keywords.PhraseCount - 1
            filter = keywords.PhraseItem(i)
            iFilterMatch = YSUtil_CompareFilter(attachmentName, filter)
            If iFilterMatch <> 0 Then
                CheckForExceptions = True
                Exit Function
            Else
                'Do nothing. Continue loop checking filters
            End If
        Next

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.CheckforExceptions")

    End Function

    ''' <summary>
    ''' Opens the file in a new Publisher instance without saving changes and prints it using the
    ''' non-email printer settings for page range, copies and collation. It returns True only once
    ''' PrintOutEx has returned without an exception; any exception shows a message and returns
    ''' False.
    ''' </summary>
    Public Function PrintPub(ByVal strPath As String) As Boolean
        Dim myDefaultSettings As Printing.PrinterSettings
        Dim CollateDefault As Boolean
        Dim CopiesDefault As Short
        Dim intFromPage As Integer
        Dim intToPage As Integer
        Dim defaultPrinter As String
        Dim lc_where As Integer
        Dim Result As Boolean = False
        Dim Missing As Object = Nothing

        Try
            WriteToLog("PrintPub", "Entering to print the Publisher File")

            lc_where = 2
            Dim publisherApp As New Microsoft.Office.Interop.Publisher.Application
            Dim publisherDoc As Microsoft.Office.Interop.Publisher.Document = publisherApp.Open(strPath, True, False, Microsoft.Office.Interop.Publisher.PbSaveOptions.pbDoNotSaveChanges)
            lc_where = 4
            If Not publisherDoc Is Nothing Then
                lc_where = 6

                Dim thePrinterSetting As New CPrinterSettings
                ' FetchPrinterSettings(False) selects the attachment (non-email) settings. The
                ' same False flag is used by PrintXLS and by PrintDOC for attachments.
                myDefaultSettings = thePrinterSetting.FetchPrinterSettings(False)
                thePrinterSetting = Nothing
                CollateDefault = myDefaultSettings.Collate
                CopiesDefault = myDefaultSettings.Copies

                intFromPage = myDefaultSettings.FromPage
                intToPage = myDefaultSettings.ToPage
                defaultPrinter = myDefaultSettings.PrinterName
                lc_where = 8
                publisherDoc.PrintOutEx(intFromPage, intToPage, Missing, CopiesDefault, CollateDefault, Microsoft.Office.Interop.Publisher.PbPrintStyle.pbPrintStyleDefault)

                Result = True
                WriteToLog("PrintPub", "result" & Result)
            End If
        Catch e As Exception
            YSUtil_MsgBox("Error occurred at Line: " & lc_where & ".  Reason: " & e.GetBaseException.ToString(), MsgBoxResult.Ok, "AutoPrint.PrintPub")
        End Try

        WriteToLog("PrintPub", "Successfully Printed Publisher File")
        Return Result
    End Function

    ''' <summary>
    ''' Prints a presentation indirectly: PowerPoint exports it to a temporary PDF, then the same
    ''' PrintHelper request used for PDFs is written and launched. It returns True once the helper
    ''' has exited or the wait has run out, whatever the helper reported.
    ''' </summary>
    Private Function PrintPPT(ByVal powerpointPPTFileName As String) As Boolean
        Dim myLongFileName As String = String.Empty
        On Error GoTo ErrorHandler

        Dim lc_where As Integer = 2

        Dim powerpointApp As PowerPoint.Application
        Dim powerpointDoc As PowerPoint.Presentation
        PrintPPT = False 'Assume failure
        powerpointApp = New PowerPoint.Application
        ' Alerts are switched off so no dialog can block the unattended run. Open is called with
        ' ReadOnly True, Untitled False and WithWindow False.
        powerpointApp.DisplayAlerts = PowerPoint.PpAlertLevel.ppAlertsNone
        powerpointDoc = powerpointApp.Presentations.Open(powerpointPPTFileName, True, False, False)

        If powerpointDoc IsNot Nothing Then

            ' The PDF gets a GUID-based temp name with .tmp swapped for .pdf, so parallel exports
            ' never share a file.
            myLongFileName = YSUtil_GetTempFileNameGUID("TEMP")
            myLongFileName = myLongFileName.Replace(".tmp", ".pdf")

            lc_where = 4

            Dim myIntent As PowerPoint.PpFixedFormatIntent = PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint
            Dim myFormat As PowerPoint.PpFixedFormatType = PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF
            ' Exports every slide, excluding hidden ones, with print intent, so the PDF matches
            ' what printing the slides would produce.
            powerpointDoc.ExportAsFixedFormat(FixedFormatType:=myFormat, _
                        Path:=myLongFileName, _
                        Intent:=myIntent, _
                        FrameSlides:=False, HandoutOrder:=PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, _
                        OutputType:=PowerPoint.PpPrintOutputType.ppPrintOutputSlides, PrintHiddenSlides:=False, _
                        PrintRange:=Nothing, RangeType:=PowerPoint.PpPrintRangeType.ppPrintAll, SlideShowName:="", _
                        IncludeDocProperties:=False, KeepIRMSettings:=True, _
                        DocStructureTags:=True, BitmapMissingFonts:=True, UseISO19005_1:=False)

            lc_where = 6

            ' Marking the presentation as saved lets Close discard it without asking to save.
            powerpointDoc.Saved = True
            powerpointDoc.Close()
            YSUtil_DestroyComObject(powerpointDoc)
            powerpointDoc = Nothing

        End If
        lc_where = 8
        ' PowerPoint is quit only when no other presentation remains open in that instance.
        If powerpointApp.Presentations.Count = 0 Then
            powerpointApp.Quit()
        End If
        powerpointApp = Nothing

        'Need to verify PrintHelper has already finished before processing another print (i.e. fix for copy entire folder and print temp file in network shares)
        Dim PrintHelperRunning As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        ' PrintStyle picks the helper executable: "BuiltIn", which is also the default, runs one
        ' PrintHelper, and any other value runs the other. PrintPDF, PrintHTML and PrintImage use
        ' the same mapping.
        If PrintHelperRunning = "BuiltIn" Then
            PrintHelperRunning = "PrintHelperGnostice"
        Else
            PrintHelperRunning = "PrintHelperAtalasoft"
        End If

        Dim oPL As New ElnetoShared.CProcessList

        ' A helper that is still running from an earlier job only triggers a warning box. Printing
        ' then goes ahead anyway.
        Dim ItsRunning As Boolean = oPL.IsProcessRunning(PrintHelperRunning)
        If ItsRunning = True Then

            Dim msg As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            YSUtil_MsgBox(msg, vbOKOnly, "AutoPrint.PrintItem")
        End If
        oPL = Nothing

        ' Each request gets its own GUID-named XML file in the user temp folder, so a new request
        ' never overwrites one the helper may still be reading.
        Dim mySourceFile As String = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()     'Open the file for writing...

        Dim myStreamWriter As New System.IO.StreamWriter(mySourceFile, False)

        myStreamWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        myStreamWriter.WriteLine("<PrinterRequest>")
        myStreamWriter.WriteLine("<Section>AutoPrint</Section>")
        myStreamWriter.WriteLine("<FriendlyName>Auto Print</FriendlyName>")

        Dim mySetting As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        myStreamWriter.WriteLine("<PrintStyle>" & mySetting & "</PrintStyle>")

        Dim pdfDpi As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PDF_DPI", "200")
        myStreamWriter.WriteLine("<PDF_DPI>" & pdfDpi & "</PDF_DPI>")

        myStreamWriter.WriteLine("<Password></Password>")
        WriteToLog("PrintItem", "New strPath: " & myLongFileName)
        myStreamWriter.WriteLine("<FileToPrint>CDATA[" & myLongFileName & "]</FileToPrint>")    'Doesn't matter which path this is...

        myStreamWriter.WriteLine("</PrinterRequest>")
        myStreamWriter.Flush()
        myStreamWriter.Close()
        myStreamWriter.Dispose()
        myStreamWriter = Nothing

        WriteToLog("PrintItem", "Preparing PDF at " & myLongFileName)

        ' WaitForFile is called on the exported PDF before the helper is launched to read it.
        WaitForFile(myLongFileName, "AutoPrint", "Auto Print")

        ' Starts the helper from the application's own folder, hidden (show command 0), with the
        ' quoted request file path as its only parameter.
        SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & PrintHelperRunning & ".exe """, """" & mySourceFile & """", "", 0)

        oPL = New ElnetoShared.CProcessList
        ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

        ' 600 polls of 200 ms make about two minutes. Once that runs out the loop ends even if the
        ' helper is still running, and the function reports success.
        Dim timeout As Integer = 600  '2 minutes
        Do While (ItsRunning = True)
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            oPL = New ElnetoShared.CProcessList
            ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

            If timeout = 0 Then
                ItsRunning = False
            Else
                timeout = timeout - 1
            End If
        Loop

        WriteToLog("PrintItem", "Successfully submitted Power Point print job")
        Return True

' On failure, the presentation is closed and PowerPoint is quit if nothing else is open there,
' then False is returned.
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintPPT")
        If powerpointDoc IsNot Nothing Then powerpointDoc.Close()
        If powerpointApp IsNot Nothing AndAlso powerpointApp.Presentations.Count = 0 Then powerpointApp.Quit()
        Return False

    End Function

#Region "PDF file..."
    ''' <summary>
    ''' Prints ProcessInfo.PrintFileName through the PrintHelper. It writes a PrinterRequest XML
    ''' file, launches the helper chosen by PrintStyle, and polls until the helper exits or two
    ''' minutes pass. If the AutoPrint PrintError setting then reads "Error", it tries once more
    ''' with the other print style. The result is False only when PrintError still reads "Error"
    ''' after that.
    ''' </summary>
    Public Function PrintPDF() As Boolean

        'We passed this a temp file and not the original file, as we will finally delete this temp file....

        Dim lc_where As Integer
        On Error GoTo ErrorHandler
        PrintPDF = False

        'Will create a XML file and wait for task to be processed, to send error between processes in order to set retry
        Dim PrintHelperRunning As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        If PrintHelperRunning = "BuiltIn" Then
            PrintHelperRunning = "PrintHelperGnostice"
        Else
            PrintHelperRunning = "PrintHelperAtalasoft"
        End If
        Dim oPL As New ElnetoShared.CProcessList
        Dim ItsRunning As Boolean = oPL.IsProcessRunning(PrintHelperRunning)
        If ItsRunning = True Then
            Dim msg As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            YSUtil_MsgBox(msg, vbOKOnly, "AutoPrint.PrintItem")
        End If
        oPL = Nothing
        Dim mySourceFile As String = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()     'Open the file for writing...

        Dim myStreamWriter As New System.IO.StreamWriter(mySourceFile, False)

        myStreamWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        myStreamWriter.WriteLine("<PrinterRequest>")
        myStreamWriter.WriteLine("<Section>AutoPrint</Section>")
        myStreamWriter.WriteLine("<FriendlyName>Auto Print</FriendlyName>")
        'During a browser session what printer are we using? If this gets changed during a session then we will hang if we switch this midstream....

        Dim mySetting As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        myStreamWriter.WriteLine("<PrintStyle>" & mySetting & "</PrintStyle>")

        Dim pdfDpi As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PDF_DPI", "200")
        myStreamWriter.WriteLine("<PDF_DPI>" & pdfDpi & "</PDF_DPI>")

        myStreamWriter.WriteLine("<Password></Password>")
        ' Only "&" is escaped for the XML text, so "Tom & Jerry.pdf" is written as "Tom &amp;
        ' Jerry.pdf". Other characters go into the request unchanged.
        Dim escapedFileName As String = ProcessInfo.PrintFileName.Replace("&", "&amp;") ' 5.6 update: a file name may hold an '&'
        WriteToLog("PrintItem", "New strPath: " & escapedFileName)
        myStreamWriter.WriteLine("<FileToPrint>CDATA[" & escapedFileName & "]</FileToPrint>")    'Doesn't matter which path this is...

        myStreamWriter.WriteLine("</PrinterRequest>")
        myStreamWriter.Flush()
        myStreamWriter.Close()
        myStreamWriter.Dispose()
        myStreamWriter = Nothing

        'We now have a file in the temp directory with our data in it. THIS WILL PRINT YOUR PDF FILE! LET'S GO!!!
        WriteToLog("PrintItem", "Preparing PDF at " & ProcessInfo.PrintFileName)

        ' The request file is complete at this point. WaitForFile is called on the PDF before the
        ' helper starts.
        WaitForFile(ProcessInfo.PrintFileName, "AutoPrint", "Auto Print")

        'Run Print

        ' Call the ShellExecute function to start the print helper with our request file.
        SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & PrintHelperRunning & ".exe """, """" & mySourceFile & """", "", 0)

        oPL = New ElnetoShared.CProcessList
        ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)
        ' 600 polls of 200 ms make about two minutes. A timeout ends the wait without counting as
        ' a failure.
        Dim timeout As Integer = 600  '2 minutes

        Do While (ItsRunning = True)
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            oPL = New ElnetoShared.CProcessList
            ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

            If timeout = 0 Then
                ItsRunning = False
            Else
                timeout = timeout - 1
            End If
        Loop

        WriteToLog("PrintItem", "Successfully submitted PDF print job")
        'Now we need to look for any error that may have ocurred.

        Dim PrintHelperError As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintError", "")
        ' A PrintError of "Error" leads to exactly one retry. "Basic" flips to "BuiltIn", and any
        ' other style, "BuiltIn" included, flips to "Basic". The setting is cleared first, so the
        ' value read afterwards reflects only the retry.
        If PrintHelperError = "Error" Then
            'We had an error so we will loop back and try it again with a different print driver...

            If mySetting = "Basic" Then 'We need to flip the print driver.....
                mySetting = "BuiltIn"
                WriteToLog("PrintItem", "Retry = Gnostice")
            Else
                mySetting = "Basic"
                WriteToLog("PrintItem", "Retry = Basic")
            End If

            'Clear the error...
            SaveSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintError", "")

            'Write out the file print driver changed...

            If mySetting = "BuiltIn" Then
                ' Helper choice for the retry follows the flipped style: "BuiltIn" selects the
                ' first helper, "Basic" the other.
                PrintHelperRunning = "PrintHelperGnostice"
            Else
                PrintHelperRunning = "PrintHelperAtalasoft"
            End If

            ' The retry uses a new request file with its own GUID name rather than rewriting the
            ' first one.
            mySourceFile = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()  'Open the file for writing...

            myStreamWriter = New System.IO.StreamWriter(mySourceFile, False)

            myStreamWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            myStreamWriter.WriteLine("<PrinterRequest>")
            myStreamWriter.WriteLine("<Section>AutoPrint</Section>")
            myStreamWriter.WriteLine("<FriendlyName>Auto Print</FriendlyName>")

            myStreamWriter.WriteLine("<PrintStyle>" & mySetting & "</PrintStyle>")  'This is where we switch the print driver if this fails!

            pdfDpi = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PDF_DPI", "200")
            myStreamWriter.WriteLine("<PDF_DPI>" & pdfDpi & "</PDF_DPI>")
            myStreamWriter.WriteLine("<Password></Password>")

            escapedFileName = ProcessInfo.PrintFileName.Replace("&", "&amp;") ' 5.6 update: a file name may hold an '&'
            WriteToLog("PrintItem", "New strPath: " & escapedFileName)
            'Doesn't matter which path this is...
            myStreamWriter.WriteLine("<FileToPrint>CDATA[" & escapedFileName & "]</FileToPrint>")

            myStreamWriter.WriteLine("</PrinterRequest>")
            myStreamWriter.Flush()
            myStreamWriter.Close()
            myStreamWriter.Dispose()
            myStreamWriter = Nothing

            WriteToLog("PrintItem", "Preparing PDF at " & ProcessInfo.PrintFileName)

            WaitForFile(ProcessInfo.PrintFileName, "AutoPrint", "Auto Print")

            SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & PrintHelperRunning & ".exe """, """" & mySourceFile & """", "", 0)

            oPL = New ElnetoShared.CProcessList
            ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)
            timeout = 600  '2 minutes

            Do While (ItsRunning = True)
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
                oPL = New ElnetoShared.CProcessList
                ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

                If timeout = 0 Then
                    ItsRunning = False
                Else
                    timeout = timeout - 1
                End If
            Loop
        End If

        ' PrintError is read again after the optional retry. "Error" here means both attempts
        ' failed; anything else, including a helper that timed out without writing it, returns
        ' True.
        PrintHelperError = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintError", "")
        If PrintHelperError = "Error" Then
            Return False
        End If

        Return True

' Any runtime error shows a message and returns False. lc_where is never assigned in this
' function, so the message always reports 0.
ErrorHandler:     YSUtil_MsgBox("Error occurred at line " & lc_where & ". Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintPDF")
        Return False

    End Function
#End Region
    ''' <summary>
    ''' Replaces text in a file through Scripting.FileSystemObject and returns True only when a
    ''' change was written. The Contains test is case-sensitive while Replace uses
    ''' CompareMethod.Text. So with the text "Foo foo", finding "foo" passes the test and both words
    ''' are replaced, but finding "FOO" fails the test and nothing changes. A missing file returns
    ''' False.
    ''' </summary>
    Private Function ReplaceTextInFile(ByVal FilePath As String, ByVal FindText As String, ByVal ReplaceText As String) As Boolean
        Dim FileHead As String = ""
        Dim MyFileSystemObject As New Scripting.FileSystemObject
        ReplaceTextInFile = False   'No Changes
        Dim textstream As Scripting.TextStream

        If MyFileSystemObject.FileExists(FilePath) Then
            textstream = MyFileSystemObject.OpenTextFile(FilePath, Scripting.IOMode.ForReading) 'Open it for reading
            FileHead = textstream.ReadAll() 'Yes Read it all then close it.
            textstream.Close()
            textstream = Nothing
        Else
            FileHead = ""
        End If

        Try
            If FileHead.Contains(FindText) Then
                FileHead = Replace(FileHead, FindText, ReplaceText, , , CompareMethod.Text)
                ReplaceTextInFile = True 'Changed it
            End If
            If ReplaceTextInFile = True Then
                If MyFileSystemObject.FileExists(FilePath) Then
                    textstream = MyFileSystemObject.OpenTextFile(FilePath, Scripting.IOMode.ForWriting, False)   'Open it for writing
                    textstream.Write(FileHead)   'Lets put it back together
                    textstream.Close()
                Else
                    'No File
                End If
            End If
        Catch ex As Exception
            ReplaceTextInFile = False
        End Try

        MyFileSystemObject = Nothing

    End Function

    ''' <summary>
    ''' Copies the margins from the page settings onto the Word document. PageSettings margins are
    ''' in hundredths of an inch, so dividing by 100 gives inches before InchesToPoints; a Top of
    ''' 100 becomes 1 inch, which is 72 points. m_myWordApp must be open, and a failure shows a
    ''' message and returns False.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Word.Document, ByVal myPageSettings As Printing.PageSettings) As Boolean
        'We want to change the margins on the document, but by how much
        Try
            myWordDoc.PageSetup.TopMargin = m_myWordApp.InchesToPoints(CType(myPageSettings.Margins.Top / 100, Single))
            myWordDoc.PageSetup.LeftMargin = m_myWordApp.InchesToPoints(CType(myPageSettings.Margins.Left / 100, Single))
            myWordDoc.PageSetup.RightMargin = m_myWordApp.InchesToPoints(CType(myPageSettings.Margins.Right / 100, Single))
            myWordDoc.PageSetup.BottomMargin = m_myWordApp.InchesToPoints(CType(myPageSettings.Margins.Bottom / 100, Single))
        Catch ex As Exception
            YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.ChangeMargins")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Prints one file through Word. It opens Word if needed, selects the printer and page settings
    ''' for email or attachment, opens the file read-only, adds the owner heading and page numbers
    ''' for emails, applies margins, orientation and print range, prints in the foreground, closes
    ''' the document and quits Word. True means PrintOut returned without error.
    ''' </summary>
    Private Function PrintDOC(ByVal strPath As String, ByVal email As Boolean, ByVal mailboxOwnerName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lc_where As Integer = 2
        Dim wrdDoc As Word.Document
        Dim wrdRange As Word.WdPrintOutRange = Word.WdPrintOutRange.wdPrintAllDocument
        PrintDOC = False
        WriteToLog("PrintDOC", "Preparing to print " & strPath)

        ' OpenWord's result is not checked. If it fails ten times, the next use of m_myWordApp
        ' raises and the error goes to ErrorHandler.
        If m_myWordApp Is Nothing Then
            OpenWord()
        End If

        lc_where = 4
        'The e-mail has page and printer settings of its own
        Dim thePrinterSetting As New CPrinterSettings
        ' The email flag chooses which stored settings CPrinterSettings returns: True gives the
        ' email settings, False the attachment settings.
        Dim myPageSettings As Printing.PageSettings = thePrinterSetting.FetchPageSettings(email)
        Dim myPrinterSettings As Printing.PrinterSettings = thePrinterSetting.FetchPrinterSettings(email)
        thePrinterSetting = Nothing

        lc_where = 6
        'Sets Word's printer without changing the Windows default printer
        m_myWordApp.WordBasic.FilePrintSetup(Printer:=myPrinterSettings.PrinterName, DoNotSetAsSysDefault:=1)

        lc_where = 8
        ' Opened with ConfirmConversions False, ReadOnly True and AddToRecentFiles False, so no
        ' dialog appears and the user's recent-files list is untouched.
        wrdDoc = m_myWordApp.Documents.OpenNoRepairDialog(strPath, False, True, False, Visible:=True)
        If wrdDoc IsNot Nothing Then
            ' The heading is inserted before the page numbers are added, and both apply only to
            ' the email body, never to attachments.
            If email Then
                lc_where = 10
                PrependAccountName(mailboxOwnerName, wrdDoc)
                AddBasicPageNumbers(wrdDoc)
            End If

            lc_where = 12
            ChangeMargins(wrdDoc, myPageSettings)
            If myPageSettings.Landscape Then
                wrdDoc.PageSetup.Orientation = Word.WdOrientation.wdOrientLandscape
            Else
                wrdDoc.PageSetup.Orientation = Word.WdOrientation.wdOrientPortrait
            End If

            lc_where = 14
            ' AllPages keeps the initial whole-document range. SomePages, CurrentPage and
            ' Selection map to their Word equivalents.
            If myPrinterSettings.PrintRange = PrintRange.SomePages Then
                wrdRange = Word.WdPrintOutRange.wdPrintRangeOfPages
            ElseIf myPrinterSettings.PrintRange = PrintRange.CurrentPage Then
                wrdRange = Word.WdPrintOutRange.wdPrintCurrentPage
            ElseIf myPrinterSettings.PrintRange = PrintRange.Selection Then
                wrdRange = Word.WdPrintOutRange.wdPrintSelection
            End If
            ' Built the same way whatever the range: FromPage 2 and ToPage 5 give "2-5".
            Dim sPageRange As String = myPrinterSettings.FromPage & "-" & myPrinterSettings.ToPage
            ' In the foreground, so that closing the document and Word below cancel no job
            wrdDoc.PrintOut(Background:=False, Range:=wrdRange, Copies:=myPrinterSettings.Copies, Pages:=sPageRange, Collate:=myPrinterSettings.Collate, ActivePrinterMacGX:=myPrinterSettings.Duplex)
            ' Success is recorded as soon as PrintOut returns. The document is then closed without
            ' saving and Word is shut down by CloseWord.
            PrintDOC = True
            WriteToLog("PrintDOC", "Successfully printed " & strPath)

            lc_where = 16
            wrdDoc.Close(False)
            wrdDoc = Nothing
        End If

        lc_where = 18
        CloseWord()    'Puts back the user's Word options
        Exit Function

' On error the document is closed without saving, and CloseWord runs if Word is still referenced,
' so no hidden Word instance stays behind. The function returns False.
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintDOC")
        If wrdDoc IsNot Nothing Then wrdDoc.Close(False)
        If m_myWordApp IsNot Nothing Then CloseWord()    'Puts back the user's Word options
    End Function

    ''' <summary>
    ''' The "N" format writes the GUID as 32 hex digits with no hyphens, which keeps the file name
    ''' free of characters the helper's command line would need to quote.
    ''' </summary>
    Private Function GetUniqueXMLFileName() As String
        'Each PrinterRequest file gets a name of its own, so no request overwrites an earlier one
        Return "PrinterRequest-" & Guid.NewGuid().ToString("N") & ".xml"
    End Function

    ''' <summary>
    ''' Starts a new Word instance and puts it into unattended mode. Up to ten attempts are made,
    ''' each failure showing a message box. An "RPC server is unavailable" failure also waits one
    ''' second and forces a garbage collection before the next attempt. It returns True once the
    ''' instance exists, even if some settings could not be applied.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim myCounter As Integer
        myCounter = 0
        OpenWord = False
        Dim lc_where As Integer = 10
        Do Until (OpenWord = True) Or (myCounter = 10)
            Try
                m_myWordApp = New Word.Application
                lc_where = 20
                Try
                    ' Macros are disabled, alerts suppressed and spelling and grammar checking
                    ' turned off. This inner Try keeps a settings failure from counting as a
                    ' failed start.
                    m_myWordApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
                    lc_where = 22
                    m_myWordApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
                    'Stop word from correcting spelling or starting numbered list automatically
                    m_myWordApp.Options.CheckSpellingAsYouType = False
                    m_myWordApp.Options.CheckGrammarAsYouType = False
                    m_myWordApp.Options.CheckGrammarWithSpelling = False

                Catch ex As Exception
                    Dim ErrMsg As String = "Error occurred at " & lc_where & ".  Reason: " & ex.Message
                    YSUtil_MsgBox(ErrMsg, MsgBoxResult.Ok, "AutoPrint.OpenWord")
                End Try
                OpenWord = True
            Catch ex As Exception
                'Pausing here seems to help.....
                If ex.Message.Contains("The RPC server is unavailable") = True Then
                    ' The check matches the English error text, so a localized message skips this
                    ' pause and goes straight to the next attempt.
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    GC.Collect(GC.MaxGeneration)
                End If
                Dim ErrMsg As String = "Error occurred at " & lc_where & ".  Reason: " & ex.Message
                YSUtil_MsgBox(ErrMsg, MsgBoxResult.Ok, "AutoPrint.OpenWord")
                ' After ten failures the loop ends and False is returned.
                myCounter = myCounter + 1
            End Try
        Loop

        Return OpenWord

    End Function

    ''' <summary>
    ''' Puts back the Word options saved in GlobalShared.m_WordSetting, quits Word without saving
    ''' and releases the COM object. The three Try blocks are independent, so a failed restore does
    ''' not stop Quit and a failed Quit does not stop the release. It expects m_myWordApp to be set;
    ''' when it is Nothing, each block shows its own error message.
    ''' </summary>
    Private Function CloseWord() As Boolean

        Dim lc_where As Integer = 0

        lc_where = 2

        Try
            m_myWordApp.AutomationSecurity = GlobalShared.m_WordSetting.wordAppAutomationSecurity
            m_myWordApp.DisplayAlerts = GlobalShared.m_WordSetting.wordAppDisplayAlerts
            m_myWordApp.Options.CheckSpellingAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            m_myWordApp.Options.CheckGrammarAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            m_myWordApp.Options.CheckGrammarWithSpelling = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling

        Catch ex As Exception
            Dim ErrMsg As String = "Error occurred at line " & lc_where & ".  Reason: " & ex.Message
            YSUtil_MsgBox(ErrMsg, MsgBoxResult.Ok, "AutoPrint.CloseWord")
        End Try

        lc_where = 4

        Try
            ' Quit is called with SaveChanges, OriginalFormat and RouteDocument all False, so
            ' nothing is saved or routed on the way out.
            m_myWordApp.Quit(False, False, False)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Dim ErrMsg As String = "Error occurred at line " & lc_where & ".  Reason: " & ex.Message
            YSUtil_MsgBox(ErrMsg, MsgBoxResult.Ok, "AutoPrint.CloseWord")
        End Try

        lc_where = 6
        Try
            YSUtil_DestroyComObject(m_myWordApp)
            m_myWordApp = Nothing

            lc_where = 8
            ' A full collection after releasing the Word object lets its runtime wrappers be
            ' finalized promptly.
            GC.Collect(GC.MaxGeneration)
            Return True
        Catch ex As Exception
            Dim myErrString As String = "Error occurred at line " & lc_where & ".  Reason: " & ex.Message
            YSUtil_MsgBox(myErrString, MsgBoxResult.Ok, "AutoPrint.CloseWord")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes a From/Subject header block from the top of a Word document. The label text depends
    ''' on Outlook's interface language ID, and unknown IDs fall back to the English labels. If the
    ''' first sentence starts with the From label and contains the Subject label, that one sentence
    ''' is deleted. Otherwise every sentence up to the one starting with the Subject label is
    ''' deleted.
    ''' </summary>
    Private Sub RemoveEmailHeader(ByVal myWordDoc As Word.Document)
        On Error GoTo ErrorHandler

        Dim i As Integer

        Dim myLine As Word.Range
        'Remove the Header information from the Text of the email if its there...

        Dim fromString As String
        Dim subjectString As String
        ' Each Case groups the language IDs that share the same pair of header labels.
        Select Case ProcessInfo.olApp.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDExeMode)
            Case 1033, 2057, 3081, 4105, 5129, 6153, 7177, 8201, 9225, 10249, 11273, 12297, 13321, 14345 'English
                fromString = "From:"
                subjectString = "Subject:"
            Case 1031, 3079, 4103, 5127 'German
                fromString = "Von:"
                subjectString = "Betreff:"
            Case 1034, 3082, 4106, 5130, 6154, 7178, 8202, 9226, 10250, 11274, 12298, 13322, 14346, 15370, 16394, 18442, 19466, 20490 'Spanish
                fromString = "De:"
                subjectString = "Asunto:"
            Case 2070
                fromString = "De:"
                subjectString = "Assunto:"
            Case 1036, 3084, 5132, 6156, 7180, 8204, 9228, 10252, 11276, 12300, 13324, 14348, 15372 'French
                fromString = "De:"
                subjectString = "Objet:"
            Case 1049, 2073 '"Russian"
                fromString = "Ot:"
                subjectString = "Тема:"
            Case 1030 '"Danish"
                fromString = "Fra:"
                subjectString = "Emne:"
            Case 1044, 2068 'Norwegian
                fromString = "Fra:"
                subjectString = "Emnet:"
            Case 1053, 2077 'Swedish
                fromString = "Från:"
                subjectString = "Ämne:"
            Case 1040 'Italian
                fromString = "Da:"
                subjectString = "Oggetto:"
            Case 1078 '"Afrikaans"
                fromString = "Van:"
                subjectString = "Onderwerp:"
            Case 1045 '"Polish"
                fromString = "Z:"
                subjectString = "Temat:"
            Case 1032 '"Greek"
                fromString = "Από:"
                subjectString = "Θέμα:"
            Case Else
                fromString = "From:"
                subjectString = "Subject:"
        End Select

        Dim myDocLineCount As Integer = 0
        Dim myDocLines As Word.Sentences = myWordDoc.Sentences
        If myDocLines IsNot Nothing Then
            WriteToLog("RemoveEmailHeader", "Number of lines: " & myDocLines.Count)
            myLine = myDocLines(1)
            Dim myString As String = myLine.Text
            WriteToLog("RemoveEmailHeader", "Checking line: " & myString)
            If (myString.StartsWith(fromString) = True) And (myString.Contains(subjectString) = True) Then
                WriteToLog("RemoveEmailHeader", "Removing " & myLine.Text)
                myLine.Delete()

                myLine = Nothing
            Else
                ' The search stops at the first sentence that starts with the Subject label. The i
                ' > 8 test ends the loop after the ninth sentence, so a later Subject line is not
                ' found and nothing is removed.
                For i = 1 To myDocLines.Count
                    myLine = myWordDoc.Sentences.Item(i)

                    If Not myLine Is Nothing Then
                        myString = myLine.Text
                        WriteToLog("RemoveEmailHeader", "Checking line: " & myString)
                        If myString.StartsWith(subjectString) = True Then
                            myDocLineCount = i 'Remove to here....
                            Exit For
                        End If
                    End If
                    myLine = Nothing
                    If i > 8 Then
                        Exit For
                    End If
                Next i

                If myDocLineCount > 0 Then
                    WriteToLog("RemoveEmailHeader", "Removing the first " & myDocLineCount & " lines")
                    ' Deleting from the highest index downwards keeps the lower sentence indexes
                    ' valid while sentences are removed.
                    For i = myDocLineCount To 1 Step -1
                        myLine = myWordDoc.Sentences.Item(i)
                        WriteToLog("RemoveEmailHeader", "Removing " & myLine.Text)
                        myLine.Delete()
                        myLine = Nothing
                    Next i
                End If
            End If
        End If

        Exit Sub

ErrorHandler:     'error message
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.RemoveEmailHeader")
    End Sub

    ''' <summary>
    ''' Writes the mailbox owner's name as a bold heading at the very top of the email document and
    ''' draws a black rule under it. It does nothing when the name is empty. Errors show a message
    ''' with the progress marker and leave the document as far as it got.
    ''' </summary>
    Private Sub PrependAccountName(ByVal mailboxOwnerName As String, ByVal myWordDoc As Word.Document)
        On Error GoTo ErrorHandler

        Dim lc_where As Integer = 2
        Dim myShape As Word.Shape
        Dim myLineStyle As Word.LineFormat
        'm_myWordApp is used to get the current Word app
        Dim Line As Word.Range

        If mailboxOwnerName <> "" Then

            WriteToLog("PrependAccountName", "Word Version: " & m_myWordApp.Version)

            lc_where = 4

            Dim myWindow As Microsoft.Office.Interop.Word.Window = myWordDoc.ActiveWindow
            Dim myView As Microsoft.Office.Interop.Word.View = myWindow.View
            ' The window is taken out of reading layout before the document is edited.
            myView.ReadingLayout = False
            myView = Nothing
            myWindow = Nothing
            lc_where = 400
            myWordDoc.SelectAllEditableRanges()
            lc_where = 40
            ' An empty range at position 0. Setting Text below replaces that empty range with the
            ' name, and the range grows to cover it, so the font settings apply to the heading.
            Dim myRange As Microsoft.Office.Interop.Word.Range = myWordDoc.Range(0, 0)
            lc_where = 41
            myRange.Select()
            lc_where = 42
            Line = myRange
            Dim fontRange As Word.Font
            If Line.Font Is Nothing Then
                lc_where = 43
                fontRange = New Word.Font
                lc_where = 44
                Line.Font = fontRange
            Else
                lc_where = 45
                fontRange = Line.Font
            End If
            fontRange.Name = "Segoe UI"
            fontRange.Bold = True
            fontRange.Size = 12

            lc_where = 46
            Line.Text = mailboxOwnerName
            lc_where = 48
            ' A space, a line break and a new paragraph follow the name, which separates the
            ' heading from the original first line of the body.
            Line.InsertAfter(" " & vbCrLf)

            lc_where = 49
            Line.InsertParagraphAfter()

            lc_where = 6
            ' A 300-point horizontal line anchored to the heading. The settings below stretch it
            ' to 100 percent of the margin width and position it relative to the heading's
            ' paragraph.
            myShape = myWordDoc.Shapes.AddLine(0.0!, 0.0!, 300.0!, 0.0!, Line)

            With myShape
                .RelativeVerticalPosition = Microsoft.Office.Interop.Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
                .TopRelative = 2
                .RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                .RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                .LeftRelative = 0
                .WidthRelative = 100

                myLineStyle = .Line
                With myLineStyle
                    ' Black, single, 3-point weight, and explicitly made visible.
                    .ForeColor.RGB = RGB(0, 0, 0)
                    .Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                    .Weight = 3
                    .Visible = True
                End With

            End With

            Line = Nothing

        End If
        Exit Sub

ErrorHandler:     'error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrependAccountName")
    End Sub
    ''' <summary>
    ''' Returns the name of the mailbox the message is stored in. It starts with the current session
    ''' user, and for a delegate Exchange mailbox it replaces that with the store owner. Because the
    ''' current user's name is assigned first, an error later on still returns that name after the
    ''' message box.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As RDOMail) As String
        On Error GoTo ErrorHandler
        Dim lc_where As Integer = 4
        Dim myRDOAddressEntry As RDOAddressEntry
        Dim myRDOStore As RDOStore
        Dim myRDOextMailboxStore As RDOExchangeMailboxStore

        'Default value of the owner name in case it is the current user's mailbox
        myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
        FetchMailboxOwnerName = myRDOAddressEntry.Name
        myRDOAddressEntry = Nothing

        lc_where = 6
        myRDOStore = myRDOMail.Store

        ' Only a delegate Exchange mailbox is cast to RDOExchangeMailboxStore to read Owner. All
        ' other store kinds keep the current user.
        If myRDOStore.StoreKind = TxStoreKind.skDelegateExchangeMailbox Then
            'Mailbox belongs to another user. Get the owner name

            lc_where = 8
            myRDOextMailboxStore = myRDOStore

            myRDOAddressEntry = myRDOextMailboxStore.Owner
            FetchMailboxOwnerName = myRDOAddressEntry.Name

            myRDOAddressEntry = Nothing
            myRDOextMailboxStore = Nothing
        Else
            lc_where = 10
            myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
            FetchMailboxOwnerName = myRDOAddressEntry.Name
            myRDOAddressEntry = Nothing
        End If

        myRDOStore = Nothing
        myRDOMail = Nothing
        Exit Function

ErrorHandler:     'error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.FetchMailboxOwnerName")
    End Function

    ''' <summary>
    ''' Adds page numbers to the first section of a Word document. The PageNumberPosition setting
    ''' ("Top" means the header, anything else the footer, default "Bottom") chooses where, and
    ''' PageNumberAlignment ("Left", "Right", anything else centre) chooses the alignment. It
    ''' returns True on success.
    ''' </summary>
    Private Function AddBasicPageNumbers(ByVal myWordDoc As Word.Document) As Boolean
        Dim lc_where As Integer

        On Error GoTo ErrorHandler
        AddBasicPageNumbers = False

        Dim pageNumberPosition As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", m_prefPageNumberPosition, "Bottom")
        Dim pageNumberAlignment As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", m_prefPageNumberAlignment, "Center")
        WriteToLog("AddBasicPageNumbers", "Adding page numbers to the " & pageNumberAlignment & " " & pageNumberPosition)

        lc_where = 1
        ' A Nothing document raises here. On Error routes the thrown exception to ErrorHandler,
        ' which shows it and returns False.
        If (myWordDoc Is Nothing) Then
            Throw New Exception("myWordDoc null in CWordDocument.AddTrackHistoryPageNumbers")
        End If

        Dim myWordSection As Word.Section = myWordDoc.Sections(1)
        Dim myHeadersFooters As Word.HeadersFooters
        Dim myPageNumbers As Word.PageNumbers

        If pageNumberPosition = "Top" Then
            myHeadersFooters = myWordSection.Headers
        Else
            myHeadersFooters = myWordSection.Footers
        End If

        ' Only the primary header or footer of section 1 is touched. It is linked to previous, and
        ' Add is called with the first-page flag True so page 1 is numbered too.
        myHeadersFooters.Item(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = True

        myPageNumbers = myHeadersFooters.Item(Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers

        If pageNumberAlignment = "Left" Then
            myPageNumbers.Add(Word.WdPageNumberAlignment.wdAlignPageNumberLeft, True)
        ElseIf pageNumberAlignment = "Right" Then
            myPageNumbers.Add(Word.WdPageNumberAlignment.wdAlignPageNumberRight, True)
        Else
            myPageNumbers.Add(Word.WdPageNumberAlignment.wdAlignPageNumberCenter, True)
        End If

        myPageNumbers = Nothing
        myHeadersFooters = Nothing
        myWordSection = Nothing
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.AddBasicPageNumbers")
        Exit Function

    End Function

    ''' <summary>
    ''' Prints a workbook through a hidden Excel instance with macros disabled and every prompt off,
    ''' using the non-email printer settings. It returns True once the open and print steps complete
    ''' without error, even if Open returned Nothing. Excel is quit when no workbooks remain open.
    ''' </summary>
    Public Function PrintXLS(ByVal strPath As String) As Boolean

        Dim myDefaultSettings As Printing.PrinterSettings
        Dim CollateDefault As Boolean
        Dim CopiesDefault As Short
        Dim intFromPage As Integer
        Dim intToPage As Integer
        Dim defaultPrinter As String

        Dim Missing As Object = Nothing
        Dim xlNormal As Integer = 2
        Dim lc_where As Integer

        On Error GoTo ErrorHandler

        PrintXLS = False
        WriteToLog("PrintXLS", "Preparing to print " & strPath)

        lc_where = 2
        Dim excelApp As Excel.Application = New Excel.Application 'Create an instance of Excel to work with...
        excelApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
        excelApp.DisplayAlerts = False
        excelApp.ShowStartupDialog = False
        excelApp.ShowWindowsInTaskbar = False
        excelApp.AskToUpdateLinks = False
        ' Interactive = False and Visible = False keep Excel from taking input or showing a window
        ' during the unattended print.
        excelApp.Interactive = False
        excelApp.Visible = False

        Dim workbooks As Excel.Workbooks = excelApp.Workbooks

        lc_where = 4

        ' The third argument, True, opens the workbook read-only, and AddToMru False keeps it out
        ' of the recent-files list.
        Dim xlBook As Excel.Workbook = workbooks.Open(strPath, (xlNormal), True, AddToMru:=False)
        If xlBook IsNot Nothing Then
            lc_where = 6
            xlBook.DoNotPromptForConvert = True

            Dim thePrinterSetting As New CPrinterSettings
            myDefaultSettings = thePrinterSetting.FetchPrinterSettings(False)
            thePrinterSetting = Nothing
            CollateDefault = myDefaultSettings.Collate
            CopiesDefault = myDefaultSettings.Copies
            intFromPage = myDefaultSettings.FromPage
            intToPage = myDefaultSettings.ToPage
            defaultPrinter = myDefaultSettings.PrinterName

            lc_where = 8

            ' Passes copies, printer name and collation from the settings and IgnorePrintAreas
            ' False. No From/To pages are given, so every page of the workbook prints within its
            ' defined print areas.
            xlBook.PrintOutEx(, , CopiesDefault, Missing, defaultPrinter, Missing, CollateDefault, Missing, False)

            lc_where = 10

            xlBook.Saved = True
            xlBook.Close(False)
            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(xlBook)
        End If

        lc_where = 12

        ' Excel is quit only when no workbook remains open in that instance.
        If workbooks.Count = 0 Then
            excelApp.Quit()  'There are no workbooks so kill Excel.....
        End If
        PrintXLS = True

        xlBook = Nothing
        workbooks = Nothing
        excelApp = Nothing
        Exit Function

' On error the workbook is closed without saving, Excel is quit if nothing else is open, and the
' function returns False.
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintXLS")
        If xlBook IsNot Nothing Then xlBook.Close(False)
        If excelApp IsNot Nothing AndAlso excelApp.Workbooks.Count = 0 Then excelApp.Quit()

    End Function

    ''' <summary>
    ''' Prints an HTML or text file. With PrintWithOutlook on, Word converts it to PDF and PrintPDF
    ''' prints that. Otherwise the file goes straight to the PrintHelper under the PrintStyleHTML
    ''' setting at 300 DPI. In that second route True is returned once the helper exits or 60
    ''' seconds pass, without reading PrintError.
    ''' </summary>
    Public Function PrintHTML(ByVal strPath As String) As Boolean
        On Error GoTo ErrorHandler

        Dim lc_where As Integer
        PrintHTML = False
        Dim mySourceFile As String

        Dim printWithOutlook As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintWithOutlook", 0)
        WriteToLog("PrintHTML", "printWithOutlook: " & printWithOutlook)
        If printWithOutlook <> 0 Then
            If m_myWordApp Is Nothing Then
                ' Word is opened only if no instance is currently held. If it still cannot start,
                ' the result stays False.
                OpenWord()
            End If

            WriteToLog("PrintHTML", "Typename(wordApp): " & TypeName(m_myWordApp))
            If Not m_myWordApp Is Nothing Then

                lc_where = 8
                Dim myNewFileName As String
                ' SaveDOCAsPDF returns "" on failure. That empty path then reaches PrintPDF as
                ' PrintFileName.
                myNewFileName = SaveDOCAsPDF(m_myWordApp, strPath)

                WriteToLog("PrintHTML", "myNewFileName: " & myNewFileName)

                lc_where = 10

                'Now we have a PDF file. Let's print it...
                ProcessInfo.PrintFileName = myNewFileName

                PrintHTML = PrintPDF()
                WriteToLog("PrintHTML", "Printed: " & PrintHTML)

            End If
        Else
            ' The executable is still chosen from PrintStyle, while the request's PrintStyle
            ' element comes from PrintStyleHTML, which defaults to "Native".
            Dim PrintHelperRunning As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
            If PrintHelperRunning = "BuiltIn" Then
                PrintHelperRunning = "PrintHelperGnostice"
            Else
                PrintHelperRunning = "PrintHelperAtalasoft"
            End If
            Dim oPL As New ElnetoShared.CProcessList
            Dim ItsRunning As Boolean = oPL.IsProcessRunning(PrintHelperRunning)
            If ItsRunning = True Then
                Dim msg As String = "Error occurred.  Trying to print a new file before the previous one has fully exited.  Increase the delay between print jobs.  Continuing anyway..."
                YSUtil_MsgBox(msg, vbOKOnly, "AutoPrint.PrintHTML")
            End If
            oPL = Nothing

            mySourceFile = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName() 'Open the file for writing...
            Dim myStreamWriter As New System.IO.StreamWriter(mySourceFile, False)

            myStreamWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            myStreamWriter.WriteLine("<PrinterRequest>")
            myStreamWriter.WriteLine("<Section>AutoPrint</Section>")
            myStreamWriter.WriteLine("<FriendlyName>Auto Print</FriendlyName>")
            'During a browser session what printer are we using? If this gets changed during a session then we will hang if we switch this midstream....

            Dim mySetting As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyleHTML", "Native")
            myStreamWriter.WriteLine("<PrintStyle>" & mySetting & "</PrintStyle>")
            WriteToLog("PrintItem", "New strPath: " & strPath)
            myStreamWriter.WriteLine("<PDF_DPI>300</PDF_DPI>")
            myStreamWriter.WriteLine("<Password></Password>")
            Dim escapedPath As String = strPath.Replace("&", "&amp;") ' 5.6 update: a file name may hold an '&'

            myStreamWriter.WriteLine("<FileToPrint>CDATA[" & escapedPath & "]</FileToPrint>")   'Doesn't matter which path this is...
            myStreamWriter.WriteLine("</PrinterRequest>")
            myStreamWriter.Flush()
            myStreamWriter.Close()
            myStreamWriter.Dispose()
            myStreamWriter = Nothing

            WriteToLog("PrintItem", "Preparing HTML at " & strPath)

            WaitForFile(strPath, "AutoPrint", "Auto Print")

            SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & PrintHelperRunning & ".exe """, """" & mySourceFile & """", "", 0)

            oPL = New ElnetoShared.CProcessList
            ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)
            ' 300 polls of 200 ms give about one minute, half the PDF wait.
            Dim maxtimeout As Integer = 300
            Do While (ItsRunning = True)
                System.Threading.Thread.Sleep(200)
                Application.DoEvents()
                oPL = New ElnetoShared.CProcessList
                ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

                If maxtimeout = 0 Then
                    ItsRunning = False
                Else
                    maxtimeout = maxtimeout - 1
                End If
            Loop
            WriteToLog("PrintItem", "Successfully submitted HTML print job")
            PrintHTML = True
        End If

        Exit Function
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ". Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintHTML")

    End Function

    ''' <summary>
    ''' Opens an HTML file in the given Word instance, narrows oversized images and tables to the
    ''' page, saves a PDF copy beside it and returns that PDF's path. It returns "" if the document
    ''' did not open or an error occurred. The PDF name swaps the extension, checking case-sensitive
    ''' variants in turn: "C:\T\a.html" becomes "C:\T\a.pdf", and "a.HTM" becomes "a.pdf".
    ''' </summary>
    Private Function SaveDOCAsPDF(ByVal wordApp As Word.Application, ByVal wordDocFileName As String) As String
        On Error GoTo ErrorHandler

        SaveDOCAsPDF = ""
        Dim wordDoc As Word.Document

        Dim wordDocs As Word.Documents = wordApp.Documents
        wordDoc = wordDocs.Open(wordDocFileName, False, True, False, Visible:=True)
        If wordDoc IsNot Nothing Then
            If wordDocFileName.Contains("HTML") Then
                wordDocFileName = wordDocFileName.Replace(".HTML", ".pdf")
            ElseIf wordDocFileName.Contains("html") Then
                wordDocFileName = wordDocFileName.Replace(".html", ".pdf")
            ElseIf wordDocFileName.Contains("HTM") Then
                wordDocFileName = wordDocFileName.Replace(".HTM", ".pdf")
            ElseIf wordDocFileName.Contains("htm") Then
                wordDocFileName = wordDocFileName.Replace(".htm", ".pdf")
            End If

            'Searches for images that are wider than the page width. The image is then scaled down to be page width.
            Dim inlineCount As Integer = wordDoc.InlineShapes.Count()
            Dim inlineIndex As Integer
            Dim inlineShape As Word.InlineShape
            For inlineIndex = 1 To inlineCount
                Err.Clear()
                On Error GoTo ErrorHandler

                inlineShape = wordDoc.InlineShapes.Item(inlineIndex)
                Dim imageWidth As Single

                ' Only shapes wider than the whole page are scaled, and they are scaled to the
                ' width between the margins. On a 612-point page with 72-point margins, a
                ' 936-point image gets ScaleWidth 468/936 × 100 = 50. A 500-point image is left
                ' alone.
                If inlineShape.Width > wordDoc.PageSetup.PageWidth Then
                    imageWidth = CSng((wordDoc.PageSetup.PageWidth - wordDoc.PageSetup.RightMargin - wordDoc.PageSetup.LeftMargin) / inlineShape.Width * 100.0)
                    inlineShape.ScaleWidth = imageWidth
                    WriteToLog("SaveDOCAsPDF", "ScaleWidth: " & imageWidth)
                End If

                inlineShape = Nothing
                Err.Clear()
                On Error GoTo ErrorHandler
            Next

            Dim tables As Word.Tables = wordDoc.Tables
            Dim numberOfTables As Integer

            ' Tables are checked for overflow by adding up their column widths. Resume Next inside
            ' the loop lets a table with an odd structure be skipped without aborting the
            ' conversion.
            If tables.Count > 0 Then
                Dim tCount As Integer = tables.Count
                For numberOfTables = 1 To tCount

                    On Error Resume Next
                    Dim aTable As Word.Table = tables.Item(numberOfTables)

                    Dim tableWidth As Integer
                    Dim theColumn As Word.Column
                    Dim columnCount As Integer = aTable.Columns.Count
                    Dim x As Integer

                    For x = 1 To columnCount
                        theColumn = aTable.Columns.Item(x)
                        tableWidth = CInt(tableWidth + theColumn.Width)
                    Next

                    ' A table wider than the space between the margins is set to 100 percent
                    ' preferred width, an 8-point font and autofit-to-window, so it fits within
                    ' the margins.
                    If tableWidth > wordDoc.PageSetup.PageWidth - wordDoc.PageSetup.RightMargin - wordDoc.PageSetup.LeftMargin Then
                        aTable.Select()

                        aTable.PreferredWidthType = Word.WdPreferredWidthType.wdPreferredWidthPercent
                        aTable.PreferredWidth = 100

                        aTable.Range.Font.Size = 8
                        aTable.AllowAutoFit = True
                        aTable.AutoFitBehavior(Word.WdAutoFitBehavior.wdAutoFitWindow)
                        aTable.UpdateAutoFormat()

                    End If

                    Err.Clear()
                    On Error GoTo ErrorHandler

                Next   'Loop back again and test the next table.
            End If

            tables = Nothing
            Dim fileFormat As Word.WdSaveFormat = Word.WdSaveFormat.wdFormatPDF
            ' The PDF is written, the source is closed without saving and its COM object released.
            ' Only after that does the function return the new path.
            wordDoc.SaveAs(wordDocFileName, FileFormat:=fileFormat, AddToRecentFiles:=False)
            wordDoc.Saved = True
            wordDoc.Close(False)

            YSUtil_DestroyComObject(wordDoc)
            wordDoc = Nothing

            SaveDOCAsPDF = wordDocFileName

        End If

        Exit Function

ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.SaveDOCAsPDF")
    End Function

    ''' <summary>
    ''' Sends an image file to the PrintHelper chosen by PrintStyle, at a fixed 300 DPI, and polls
    ''' for up to about one minute. It returns True after the wait whatever the helper reported, and
    ''' False only when a runtime error occurs.
    ''' </summary>
    Public Function PrintImage(ByRef strPath As String) As Boolean
        On Error GoTo ErrorHandler

        Dim lc_where As Integer
        Dim PrintHelperRunning As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        If PrintHelperRunning = "BuiltIn" Then
            PrintHelperRunning = "PrintHelperGnostice"
        Else
            PrintHelperRunning = "PrintHelperAtalasoft"
        End If
        PrintImage = False

        Dim oPL As New ElnetoShared.CProcessList
        Dim ItsRunning As Boolean = oPL.IsProcessRunning(PrintHelperRunning)
        If ItsRunning = True Then
            Dim msg As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            YSUtil_MsgBox(msg, vbOKOnly, "AutoPrint.PrintItem")
        End If
        oPL = Nothing

        Dim mySourceFile As String = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()   'Open the file for writing...

        Dim myStreamWriter As New System.IO.StreamWriter(mySourceFile, False)

        myStreamWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        myStreamWriter.WriteLine("<PrinterRequest>")
        myStreamWriter.WriteLine("<Section>AutoPrint</Section>")
        myStreamWriter.WriteLine("<FriendlyName>Auto Print</FriendlyName>")

        Dim mySetting As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintStyle", "BuiltIn")
        myStreamWriter.WriteLine("<PrintStyle>" & mySetting & "</PrintStyle>")
        myStreamWriter.WriteLine("<PDF_DPI>300</PDF_DPI>")
        myStreamWriter.WriteLine("<Password></Password>")
        ' Only "&" is escaped, matching PrintPDF, so "a & b.png" is written as "a &amp; b.png".
        Dim escapedPath As String = strPath.Replace("&", "&amp;")
        WriteToLog("PrintItem", "New strPath: " & escapedPath)
        myStreamWriter.WriteLine("<FileToPrint>CDATA[" & escapedPath & "]</FileToPrint>")

        myStreamWriter.WriteLine("</PrinterRequest>")
        myStreamWriter.Flush()
        myStreamWriter.Close()
        myStreamWriter.Dispose()
        myStreamWriter = Nothing

        WriteToLog("PrintItem", "Preparing image at " & strPath)

        WaitForFile(strPath, "AutoPrint", "Auto Print")

        SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & PrintHelperRunning & ".exe """, """" & mySourceFile & """", "", 0)

        oPL = New ElnetoShared.CProcessList
        ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)
        Dim maxtimeout As Integer = 300
        Do While (ItsRunning = True)
            System.Threading.Thread.Sleep(200)
            Application.DoEvents()
            oPL = New ElnetoShared.CProcessList
            ItsRunning = oPL.IsProcessRunning(PrintHelperRunning)

            If maxtimeout = 0 Then
                ItsRunning = False
            Else
                maxtimeout = maxtimeout - 1
            End If
        Loop

        WriteToLog("PrintItem", "Successfully submitted image print job")
        Return True

ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred printing image at line " & lc_where & "; Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintImage")
    End Function

    ''' <summary>
    ''' Prints the files inside a zip archive. It first extracts every unencrypted plain-file entry
    ''' to its own temp name, then prints the extracted files one by one with the handler for each
    ''' extension. It stops at the first failure and pauses after each success so the temp copy can
    ''' be deleted. No What-to-Print filter or exceptions list is applied to entries. A file that is
    ''' not a zip, or an archive with nothing extracted, returns False.
    ''' </summary>
    Public Function PrintZip(ByVal strPath As String, ByVal printEverything As Boolean) As Boolean
        Dim printed As Boolean
        On Error GoTo ErrorHandler
        PrintZip = False

        Dim zipFileName As String
        Dim zip As C1ZipFile
        Dim zipEntry As C1ZipEntry
        Dim zipEntries As C1ZipEntryCollection
        Dim zipIndex As Integer
        Dim tempFileName As String
        Dim myDestFileName As String
        Dim myDestFileExtension As String
        Dim extractedFiles As ArrayList
        Dim safeMail As Redemption.SafeMailItem
        Dim myMailItem As Outlook.MailItem

        Dim lc_where As Integer = 2
        extractedFiles = New ArrayList
        zipFileName = strPath
        lc_where = 4

        If C1ZipFile.IsZipFile(zipFileName) Then
            zip = New C1ZipFile(zipFileName)
            zipEntries = zip.Entries
            lc_where = 6
            WriteToLog("PrintZip", "Count of Attachments: " & zipEntries.Count)

            For zipIndex = 0 To zipEntries.Count - 1
                lc_where = 8
                zipEntry = zipEntries(zipIndex)
                WriteToLog("PrintZip", "zipIndex " & zipIndex)
                If zipEntry IsNot Nothing Then
                    lc_where = 10
                    'Only normal or archive files, no folders
                    If (zipEntry.Attributes And FileAttributes.Normal) > 0 Or (zipEntry.Attributes And FileAttributes.Archive) > 0 Or zipEntry.Attributes = 0 Then
                        If Not zipEntry.IsEncrypted Then
                            lc_where = 12
                            tempFileName = YSUtil_GetTempFileName("AutoPrint")
                            myDestFileName = zipEntry.FileName
                            lc_where = 14
                            myDestFileExtension = Path.GetExtension(myDestFileName)
                            lc_where = 16
                            ' Each entry gets a fresh temp name with ".tmp" swapped for the
                            ' entry's own extension, so entries with the same name in different
                            ' folders cannot collide. An entry with no extension loses ".tmp" and
                            ' ends up in the ProcessStartPrint branch.
                            myDestFileName = tempFileName.Replace(".tmp", myDestFileExtension)
                            lc_where = 18
                            zipEntry.Extract(myDestFileName)
                            lc_where = 20
                            extractedFiles.Add(myDestFileName)
                        End If
                    End If
                End If
                zipEntry = Nothing
            Next

            zipEntries = Nothing
            zip.Close()
            zip = Nothing
        End If

        lc_where = 22
        For zipIndex = 0 To extractedFiles.Count - 1
            lc_where = 21
            WriteToLog("PrintZip", "zipIndex :" & zipIndex)
            myDestFileName = CStr(extractedFiles(zipIndex))
            lc_where = 24
            Dim workingOn As String = "Zipped Attachment: " & myDestFileName
            WriteToLog("PrintZip", "Working On Filename: " & workingOn)
            myDestFileExtension = Path.GetExtension(myDestFileName)
            myDestFileExtension = myDestFileExtension.ToLower()
            WriteToLog("PrintZip", "myDestFileExtension: " & myDestFileExtension)
            lc_where = 26

            ' The extension is lowercased above, so the matching here is case-insensitive. The
            ' image list is shorter than IsImage's; an .emf or .wmf entry, for example, falls
            ' through to ProcessStartPrint.
            If myDestFileExtension = ".pdf" Then
                ProcessInfo.PrintFileName = myDestFileName
                printed = PrintPDF()
                ProcessInfo.HasBeenPrinted = True
                lc_where = 28
            ElseIf myDestFileExtension = ".doc" Or myDestFileExtension = ".rtf" Or myDestFileExtension = ".dot" Or myDestFileExtension = ".dotm" Or myDestFileExtension = ".docm" Or myDestFileExtension = ".dotx" Or myDestFileExtension = ".dat" Or myDestFileExtension = ".docx" Then
                If UCase(myDestFileExtension) = ".DAT" Then
                    If GetFileTextUnicode(myDestFileName) = False Then
                        printed = PrintDOC(myDestFileName, False, "")
                        If Not printed Then   'Try again..
                            WriteToLog("PrintItem", "Retry Print")
                            printed = PrintDOC(myDestFileName, False, "")
                            If Not printed Then
                                WriteToLog("PrintItem", "Retry Print Error")
                                ProcessInfo.HasBeenPrinted = False
                            Else
                                ProcessInfo.HasBeenPrinted = True
                            End If
                        Else
                            ProcessInfo.HasBeenPrinted = True
                        End If
                    Else
                        YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "AutoPrint.PrintItem")
                    End If
                Else
                    printed = PrintDOC(myDestFileName, False, "")
                    If Not printed Then   'Try again..
                        WriteToLog("PrintItem", "Retry Print")
                        printed = PrintDOC(myDestFileName, False, "")
                        If Not printed Then
                            WriteToLog("PrintItem", "Retry Print Error")
                            ProcessInfo.HasBeenPrinted = False
                        Else
                            ProcessInfo.HasBeenPrinted = True
                        End If
                    Else
                        ProcessInfo.HasBeenPrinted = True
                    End If
                End If
                lc_where = 30
            ElseIf myDestFileExtension = ".xls" Or myDestFileExtension = ".csv" Or myDestFileExtension = ".xlsm" Or myDestFileExtension = ".xlsx" Or myDestFileExtension = ".xltx" Or myDestFileExtension = ".xltm" Then
                printed = PrintXLS(myDestFileName)
                ProcessInfo.HasBeenPrinted = printed
            ElseIf myDestFileExtension = ".ppt" Or myDestFileExtension = ".pptx" Or myDestFileExtension = ".pptm" Or myDestFileExtension = ".potx" Or myDestFileExtension = ".potm" Or myDestFileExtension = ".ppam" Or _
                myDestFileExtension = ".ppsx" Or myDestFileExtension = ".ppsm" Or myDestFileExtension = ".pps" Or myDestFileExtension = ".pot" Then
                printed = PrintPPT(myDestFileName)
                ProcessInfo.HasBeenPrinted = True
                lc_where = 32
            ElseIf myDestFileExtension = ".jpg" Or myDestFileExtension = ".jpeg" Or myDestFileExtension = ".gif" Or myDestFileExtension = ".tif" Or myDestFileExtension = ".tiff" Or myDestFileExtension = ".png" Or myDestFileExtension = ".bmp" Then
                printed = PrintImage(myDestFileName)
                ProcessInfo.HasBeenPrinted = True
                lc_where = 34
            ElseIf myDestFileExtension = ".txt" Or myDestFileExtension = ".htm" Or myDestFileExtension = ".html" Then
                printed = PrintDOC(myDestFileName, False, "")
                If Not printed Then   'Try again..
                    WriteToLog("PrintItem", "Retry Print")
                    printed = PrintDOC(myDestFileName, False, "")
                    If Not printed Then
                        WriteToLog("PrintItem", "Retry Print Error")
                        ProcessInfo.HasBeenPrinted = False
                    Else
                        ProcessInfo.HasBeenPrinted = True
                    End If
                Else
                    ProcessInfo.HasBeenPrinted = True
                End If
                lc_where = 36
            ElseIf myDestFileExtension = ".msg" Or myDestFileExtension = ".eml" Or myDestFileExtension = ".tnef" Then
                'Create a new email to host the embedded email
                myMailItem = ProcessInfo.olApp.CreateItem(Outlook.OlItemType.olMailItem)
                ' Unlike PrintItem, this path loads embedded mail through a SafeMailItem created
                ' by ProgID around a blank Outlook item. It is then wrapped as RDOMail for
                ' PrintItemAttachment.
                safeMail = CreateObject("SSOutlook.SSSafeMailItem")
                safeMail.Item = myMailItem
                If myDestFileExtension = ".msg" Then
                    safeMail.Import(myDestFileName, Outlook.OlSaveAsType.olMSG)
                ElseIf myDestFileExtension = ".eml" Then
                    safeMail.Import(myDestFileName, rdoSaveAsType.olRFC822)
                ElseIf myDestFileExtension = ".tnef" Then
                    safeMail.Import(myDestFileName, rdoSaveAsType.olTNEF)
                End If
                ProcessInfo.AttachmentEmail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(myMailItem)
                printed = PrintItemAttachment(ProcessInfo.AttachmentEmail, ProcessInfo.PrintEverything)
                If printed Then
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & myDestFileName & " print job")
                End If
                myMailItem = Nothing
                safeMail = Nothing
                lc_where = 38
            ElseIf myDestFileExtension = ".zip" Then
                ' Nested archives recurse with the same printEverything value. Each level extracts
                ' into its own temp files.
                printed = PrintZip(myDestFileName, printEverything)
            Else
                lc_where = 40
                Dim printResult As Integer
                ' The Boolean from ProcessStartPrint is stored in an Integer, so True becomes -1
                ' and False becomes 0.
                printResult = ProcessStartPrint(myDestFileName, True)
                If printResult = -1 Then
                    printed = True
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & Path.GetExtension(myDestFileName) & " print job")
                End If
            End If

            ' A failed entry ends the loop, so the remaining extracted entries are not attempted.
            If Not printed Then
                Exit For
            End If
            ' Pause waits until the printing program releases the extracted file and then deletes
            ' it.
            Pause(myDestFileName)
        Next

        ' The value belongs to the last entry attempted. With no entries, printed was never set
        ' and stays False.
        Return printed

' On error the archive is closed if it is still open, and False is returned.
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line: " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintZip")
        If zip IsNot Nothing Then zip.Close()
    End Function

    ''' <summary>
    ''' Prints an embedded email (and, recursively, its own embedded emails and zips) the same way
    ''' PrintItem prints the top-level message, using the What-to-Print options and ExceptionsList.
    ''' It differs from PrintItem in a few ways: there is no filter check, no default-printer
    ''' handling, and no DAT case (DAT goes to the default print verb). Excel and the Outlook-HTML
    ''' route also set HasBeenPrinted True whatever the outcome. The result is the outcome of the
    ''' last print attempted.
    ''' </summary>
    Public Function PrintItemAttachment(ByVal myRDOEmail As RDOMail, ByVal printEverything As Boolean) As Boolean
        Dim x As Integer
        Dim myAttachment As Redemption.RDOAttachment
        Dim Icount As Integer
        Dim futureFileName As String
        Dim printWordDoc As Boolean
        Dim filecopy As String
        Dim attachmentPath As String
        Dim myDestFileName As String = String.Empty
        Dim myBodyFormat As String
        Dim printOutlookMessage As Boolean

        On Error GoTo ErrorHandler

        Dim lc_where As Integer
        lc_where = 1
        myBodyFormat = ""
        printOutlookMessage = False
        PrintItemAttachment = False
        If myRDOEmail Is Nothing Then
            Me.WriteToLog("PrintItem", "Print Candidate: Nothing")
        Else
        End If

        lc_where = 4
        If printEverything Then
            printOutlookMessage = True
        Else
            printOutlookMessage = ProcessInfo.TheOptions.WhatToPrintEmailWanted
        End If
        lc_where = 6
        If printOutlookMessage Then

            lc_where = 8
            Dim iPrintWithOutlookSetting As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintWithOutlook", 0)

            If iPrintWithOutlookSetting <> 0 Then  'we use Outlook to print the mail item now if possible.
                ' With PrintWithOutlook on, the embedded item is printed by Outlook through RDO
                ' PrintOut, which gives no heading, page numbers or retry.
                myRDOEmail.PrintOut()
                printOutlookMessage = True
            Else
                'We do not use Outlook to print the mail item.
                lc_where = 120
                myDestFileName = YSUtil_GetTempFileName("AutoPrint")
                lc_where = 121

                Me.MyDeleteFile(myDestFileName)

                lc_where = 122
                myDestFileName = myDestFileName.Replace(".tmp", ".mhtml")
                Dim FileFormat As Redemption.rdoSaveAsType
                FileFormat = Redemption.rdoSaveAsType.olMHTMLWithAddresses

                Dim mailboxOwnerName As String

                WriteToLog("PrintItem", "Preparing recipient names and email addresses")

                'Saving output to MHTML
                On Error Resume Next
                lc_where = 124
                Err.Clear()
                ' The same MHTML-then-HTML fallback as PrintItem, with the extension switched to
                ' .html whenever the MHTML save fails.
                myRDOEmail.SaveAs(myDestFileName, FileFormat)
                If Err.Number <> 0 Then
                    'we save the email in plain HTML as a fall-back
                    Err.Clear()
                    myDestFileName = myDestFileName.Replace(".mhtml", ".html")
                    myRDOEmail.SaveAs(myDestFileName, Redemption.rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If
                On Error GoTo ErrorHandler

                lc_where = 125
                ' For an item created to host an embedded message, the store is the one Outlook
                ' created it in. That store's owner, or else the current user, becomes the
                ' heading.
                mailboxOwnerName = FetchMailboxOwnerName(myRDOEmail)

                lc_where = 126
                Dim useWordDoc As Boolean = True
                printOutlookMessage = PrintDOC(myDestFileName, useWordDoc, mailboxOwnerName)

                If Not printOutlookMessage Then   'Try again..
                    WriteToLog("PrintItem", "Retry Print")
                    printOutlookMessage = PrintDOC(myDestFileName, useWordDoc, mailboxOwnerName)
                    If Not printOutlookMessage Then
                        WriteToLog("PrintItem", "Retry Print Error")
                        ProcessInfo.HasBeenPrinted = False
                    Else
                        ProcessInfo.HasBeenPrinted = True
                    End If
                Else
                    ProcessInfo.HasBeenPrinted = True
                End If

                myBodyFormat = myRDOEmail.BodyFormat.ToString()
            End If

            If printOutlookMessage Then
                lc_where = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myBodyFormat & " format)")
                ' On a failed body print the function returns False at once, so the embedded
                ' message's attachments are not tried.
                Pause(myDestFileName)
            Else
                PrintItemAttachment = False
                Exit Function
            End If
        End If

        lc_where = 20
        Dim attachments As ElnetoShared.CRealAttachments
        attachments = New ElnetoShared.CRealAttachments
        attachments.Section = "AutoPrint"
        attachments.olApp = Me.ProcessInfo.olApp
        lc_where = 21
        Dim attachmentsCount As Integer = attachments.Count(myRDOEmail)

        lc_where = 22
        WriteToLog("PrintItem", "Number Of Real Attachments: " & attachmentsCount)

        If attachmentsCount > 0 Then
            lc_where = 24
            Dim strPath As String
            strPath = YSUtil_GetUserTempFolder(False)

            lc_where = 26
            For Icount = 0 To attachmentsCount - 1
                lc_where = 28
                myAttachment = attachments.Item(Icount)
                lc_where = 30
                ' Same precedence as in PrintItem: (Type = olOLE) = False, so only non-OLE
                ' attachments are processed.
                If myAttachment.Type = Redemption.rdoAttachmentType.olOLE = False Then

                    lc_where = 32
                    If myAttachment.FileName <> "" Then
                        futureFileName = myAttachment.FileName
                    Else
                        futureFileName = myAttachment.DisplayName
                    End If
                    futureFileName = GetAttachmentLeafName(futureFileName)

                    attachmentPath = strPath & futureFileName

                    lc_where = 34
                    Dim iDot As Integer = InStrRev(attachmentPath, ".")
                    Dim myFileExt As String = Mid(attachmentPath, iDot + 1)
                    Dim strExt As String = UCase(myFileExt)

                    Dim PrintAttachThisTime As Boolean
                    If printEverything Then
                        PrintAttachThisTime = True
                    Else
                        PrintAttachThisTime = CheckPrintAttachmentsWanted(futureFileName)
                    End If

                    'Check if we must skip the printing of this attachment (based on Exceptions list)
                    lc_where = 35
                    Dim exceptionsList As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "ExceptionsList", "")

                    If exceptionsList <> "" Then
                        Dim attachmentHasException As Boolean = CheckForExceptions(futureFileName, exceptionsList)
                        If attachmentHasException Then
                            PrintAttachThisTime = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & exceptionsList)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & PrintAttachThisTime)

                    If PrintAttachThisTime Then
                        attachmentPath = strPath + futureFileName

                        'If it exists then we already have a Temp file with this name so lets get a different one...
                        filecopy = attachmentPath

                        ' x is declared for this call and starts at 0, so suffixes start again
                        ' from 0 for each embedded message, not from where the outer call left
                        ' off.
                        Do While Dir(filecopy) <> ""
                            Dim ourPosition As Integer
                            ourPosition = InStrRev(attachmentPath, ".")
                            If ourPosition = 0 Then
                                filecopy = attachmentPath & "-" & x
                            Else
                                Dim LeftString As String = Mid(attachmentPath, 1, ourPosition - 1)
                                Dim RightString As String = Mid(attachmentPath, ourPosition, Len(attachmentPath) - ourPosition + 1)
                                filecopy = LeftString & "-" & x & RightString
                            End If
                            x = x + 1
                        Loop

                        attachmentPath = filecopy

                        myAttachment.SaveAsFile(attachmentPath)

                        lc_where = 36
                        printWordDoc = True
                        WriteToLog("CheckEmailFilters", "Printing attachment " & Icount & ": " & attachmentPath)

                        If IsImage(strExt) Then
                            lc_where = 38
                            printOutlookMessage = PrintImage(attachmentPath)
                            ProcessInfo.HasBeenPrinted = True
                            If printOutlookMessage Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                            End If

                        ElseIf UCase(strExt) = "HTML" Or UCase(strExt) = "HTM" Or UCase(strExt) = "MHT" Or UCase(strExt) = "MHTML" Or UCase(strExt) = "XML" Or UCase(strExt) = "TXT" Then
                            lc_where = 40
                            Dim iPrintWithOutlookSetting As Integer = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintWithOutlook", 0)
                            If iPrintWithOutlookSetting = 0 Then
                                printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                If Not printOutlookMessage Then
                                    WriteToLog("PrintItem", "Retry Print")
                                    printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                    If Not printOutlookMessage Then
                                        WriteToLog("PrintItem", "Retry Print Error")
                                        ProcessInfo.HasBeenPrinted = False
                                    Else
                                        ProcessInfo.HasBeenPrinted = True
                                    End If
                                Else
                                    ProcessInfo.HasBeenPrinted = True
                                End If
                            Else
                                ' PrintHTML's result decides whether the attachment counts as
                                ' printed. HasBeenPrinted is nevertheless set True here.
                                printOutlookMessage = PrintHTML(attachmentPath)
                                ProcessInfo.HasBeenPrinted = True
                            End If

                        ElseIf UCase(strExt) = "DOC" Or UCase(strExt) = "DOCM" Or UCase(strExt) = "DOCX" Or UCase(strExt) = "DOTX" Or UCase(strExt) = "DOT" Or UCase(strExt) = "RTF" Or UCase(strExt) = "DOTM" Then
                            printOutlookMessage = PrintDOC(attachmentPath, False, "")
                            If Not printOutlookMessage Then
                                WriteToLog("PrintItem", "Retry Print")
                                printOutlookMessage = PrintDOC(attachmentPath, False, "")
                                If Not printOutlookMessage Then
                                    WriteToLog("PrintItem", "Retry Print Error")
                                    ProcessInfo.HasBeenPrinted = False
                                Else
                                    ProcessInfo.HasBeenPrinted = True
                                End If
                            Else
                                ProcessInfo.HasBeenPrinted = True
                            End If

                        ElseIf UCase(strExt) = "XLS" Or UCase(strExt) = "CSV" Or UCase(strExt) = "XLSM" Or UCase(strExt) = "XLSX" Or UCase(strExt) = "XLTX" Or UCase(strExt) = "XLTM" Then
                            printOutlookMessage = PrintXLS(attachmentPath)
                            ProcessInfo.HasBeenPrinted = True

                        ElseIf UCase(strExt) = "PPT" Or UCase(strExt) = "PPTX" Or UCase(strExt) = "PPTM" Or UCase(strExt) = "POTX" Or UCase(strExt) = "POTM" Or UCase(strExt) = "PPAM" Or _
                            UCase(strExt) = "PPSX" Or UCase(strExt) = "PPSM" Or UCase(strExt) = "PPS" Or UCase(strExt) = "POT" Then
                            printOutlookMessage = PrintPPT(attachmentPath)
                            ProcessInfo.HasBeenPrinted = True
                            lc_where = 32

                        ElseIf UCase(strExt) = "PDF" Then
                            ProcessInfo.PrintFileName = attachmentPath
                            printOutlookMessage = PrintPDF()
                            ProcessInfo.HasBeenPrinted = True

                        ElseIf UCase(strExt) = "PUB" Then
                            printOutlookMessage = PrintPub(attachmentPath)
                            ProcessInfo.HasBeenPrinted = True

                        ElseIf UCase(strExt) = "ZIP" Then
                            printOutlookMessage = PrintZip(attachmentPath, printEverything)

                        ElseIf UCase(strExt) = "MSG" Or UCase(strExt) = "EML" Or UCase(strExt) = "TNEF" Then
                            'Create a new email to host the embedded email
                            lc_where = 46
                            Dim myMailItem As Outlook.MailItem = ProcessInfo.olApp.CreateItem(Outlook.OlItemType.olMailItem)
                            Dim newEmail As RDOMail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(myMailItem)
                            lc_where = 47

                            Select Case UCase(strExt)
                                Case "MSG"
                                    newEmail.Import(attachmentPath, Outlook.OlSaveAsType.olMSG)
                                Case "EML"
                                    newEmail.Import(attachmentPath, rdoSaveAsType.olRFC822)
                                Case "TNEF"
                                    newEmail.Import(attachmentPath, rdoSaveAsType.olTNEF)
                            End Select

                            lc_where = 48
                            ' Recursion goes one level deeper for each embedded message inside an
                            ' embedded message. Every level shares ProcessInfo.
                            printOutlookMessage = PrintItemAttachment(newEmail, printEverything)

                            If printOutlookMessage Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                            End If

                            printWordDoc = False

                            myMailItem = Nothing
                            newEmail = Nothing

                        Else    'We will assume that it is something we can print with the default print verb...
                            lc_where = 50
                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & attachmentPath)
                            WaitForFile(attachmentPath, "AutoPrint", "Auto Print")

                            Dim myResult As Integer

                            'Returns a value greater than 32 if successful
                            myResult = SafeNativeMethods.ShellExecute(0, "print", attachmentPath, "", "", vbHide)

                            If myResult <= 32 Then
                                Dim errorMessage As String = "Error occurred.  Reason: " & GetFileError(myResult) & vbNewLine & _
                                    "Operating on file: " & attachmentPath
                                YSUtil_MsgBox(errorMessage, vbOKOnly, "AutoPrint.CheckEmailFilters")
                            Else
                                printOutlookMessage = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExt & " print job")
                            End If
                        End If

                        ' A failed attachment is released here and skipped, because Continue For
                        ' bypasses the shared release below.
                        If printOutlookMessage = False Then
                            lc_where = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & attachmentPath)
                            YSUtil_DestroyComObject(myAttachment)
                            myAttachment = Nothing
                            Continue For
                        End If

                        lc_where = 52

                        If printWordDoc = True Then

                        End If

                    End If
                End If

                YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing

            Next

        End If

        PrintItemAttachment = printOutlookMessage
        Exit Function

' The message names this function, and False is returned. The default printer is not touched here;
' the outer PrintItem restores it.
ErrorHandler:     'Error
        Dim myErrString As String = Err.Description

        Dim tempPath As String = YSUtil_GetUserTempFolder(False)
        Dim msg As String = "Error occurred at line " & lc_where & ".  Reason: " & myErrString
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "AutoPrint.PrintItemAttachment")

    End Function

    ''' <summary>
    ''' Every call creates a new CLog and tags the entry with this class and the given function
    ''' name.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim log As New CLog()
        log.SaveMessage("AutoPrint.CPrintItem", functionName, msg)
        log = Nothing
    End Sub

    ''' <summary>
    ''' Deletes a file if it exists and logs when it is still there afterwards. Resume Next swallows
    ''' delete errors, so a locked file only shows up in the log. Returning Nothing from a Boolean
    ''' function always gives False, so the result carries no information.
    ''' </summary>
    Public Function MyDeleteFile(ByVal myFileName As String) As Boolean
        On Error Resume Next

        If My.Computer.FileSystem.FileExists(myFileName) Then

            My.Computer.FileSystem.DeleteFile(myFileName)

            Err.Clear()
            If My.Computer.FileSystem.FileExists(myFileName) Then
                WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
            End If

        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns True only when the PrintEmailWanted setting is on and the item also passes
    ''' CheckEmailFilters.
    ''' </summary>
    Private Function CheckPrintEmailWanted(ByRef safeItem As Object) As Boolean
        CheckPrintEmailWanted = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "PrintEmailWanted", "False"))

        If CheckPrintEmailWanted Then
            CheckPrintEmailWanted = CheckEmailFilters(safeItem)
        End If

    End Function

    ''' <summary>
    ''' Decides whether a message passes the AutoPrint filters. With filtering off every message
    ''' passes. With it on, the enabled tests run in order (sender name, subject, sender SMTP
    ''' address, To recipients), each only if nothing has matched yet, and the first nonzero
    ''' YSUtil_CompareFilter result passes the message. If filtering is on but all four tests are
    ''' off, nothing ever passes. Errors show a message and return False.
    ''' </summary>
    Private Function CheckEmailFilters(ByVal safeItem As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim FilterSender As Boolean
        Dim FilterSubject As Boolean
        Dim FilterSenderAddress As Boolean
        Dim FilterTo As Boolean
        Dim SenderText As String = ""
        Dim SubjectText As String = ""
        Dim SenderAddressText As String = ""
        Dim ToText As String = ""
        Dim SenderName As String

        Dim PrintEmail As Boolean
        Dim lc_where As Integer = 2

        If CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterEnabled", "False")) = False Then
            PrintEmail = True
            'assume true if filters are off or changing to true if passing any opened filter.
        Else

            PrintEmail = False

            ' The "0" defaults convert through CBool to False, so any test never configured stays
            ' off.
            FilterSender = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSenderEnabled", "0"))
            FilterSubject = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSubjectEnabled", "0"))
            FilterSenderAddress = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSenderAddressEnabled", "0"))
            FilterTo = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterToEnabled", "0"))
            lc_where = 4
            If FilterSender = True Then
                SenderText = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSenderText", "")
            End If

            If FilterSubject = True Then
                SubjectText = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSubjectText", "")
            End If

            If FilterSenderAddress = True Then
                SenderAddressText = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterSenderAddressText", "")
            End If

            If FilterTo = True Then
                ToText = GetSetting(YSUtil_GetAppTitle(), "AutoPrint", "FilterToText", "")
            End If

            'Sender Name Check Section
            lc_where = 6
            If FilterSender = True Then
                SenderName = safeItem.SenderName
                If YSUtil_CompareFilter(SenderName, SenderText) <> 0 Then
                    PrintEmail = True
                End If
                WriteToLog("CheckEmailFilters", "Comparing sender name: " & SenderName & " vs " & SenderText & " :: " & CStr(PrintEmail))
            End If

            lc_where = 8
            If PrintEmail = False Then
                'Subject text...
                If FilterSubject = True Then
                    Dim SubjectCap As String
                    SubjectCap = safeItem.Subject
                    If YSUtil_CompareFilter(SubjectCap, SubjectText) <> 0 Then
                        PrintEmail = True
                    End If
                    WriteToLog("CheckEmailFilters", "Comparing subjects: " & safeItem.Subject & " vs " & SubjectText & " :: " & CStr(PrintEmail))
                End If
            End If

            lc_where = 10
            If PrintEmail = False Then
                'Sender address check
                If FilterSenderAddress = True Then
                    ' The sender is compared by SMTP address, which FetchSenderSMTPAddress
                    ' resolves from Sender with a fallback to SenderEmailAddress.
                    Dim SMTPAddress As String = FetchSenderSMTPAddress(safeItem)

                    If YSUtil_CompareFilter(SMTPAddress, SenderAddressText) <> 0 Then
                        PrintEmail = True
                    End If
                    WriteToLog("CheckEmailFilters", "Comparing sender address: " & SMTPAddress & " vs " & SenderAddressText & " :: " & CStr(PrintEmail))
                End If
            End If

            lc_where = 12
            'Recipient
            If PrintEmail = False Then
                If FilterTo = True Then

                    Dim i_Recips As Integer
                    Dim item As Object
                    Dim temp As String

                    Dim myRecipientCount As Integer

                    ' The count is read once before the loop, and recipients are fetched by their
                    ' 1-based index.
                    myRecipientCount = safeItem.Recipients.Count     'Summer2010 Bugfix 175 (Access Violation/UserQuit)
                    lc_where = 121
                    For i_Recips = 1 To myRecipientCount
                        lc_where = 122
                        item = safeItem.Recipients.item(i_Recips)
                        ' Only recipients of type MAPI_TO (1) are compared. CC and BCC entries are
                        ' passed over.
                        If item.Type = MAPI_TO Then
                            lc_where = 123
                            item = safeItem.Recipients.item(i_Recips)

                            temp = item.Address
                            If YSUtil_CompareFilter(temp, ToText) <> 0 Then
                                PrintEmail = True

                                WriteToLog("CheckEmailFilters", "Comparing TO recipients: " & safeItem.Recipients.item(i_Recips).Address & " vs " & ToText & " :: " & CStr(PrintEmail))

                            Else

                                'Normally the Name or Display Name is in the Address property
                                'so we need to extract the SMTP address of the recipient
                                'For this identify if the recipient is an Exch or SMTP user

                                lc_where = 124

                                ' When the raw Address does not match, for example because it
                                ' holds an Exchange address, the resolved SMTP address is compared
                                ' as well. An empty result is skipped.
                                Dim recipientSMTPAddress As String = GetRecipientSMTPAddress(safeItem.Recipients.item(i_Recips))

                                temp = recipientSMTPAddress

                                If temp <> "" Then

                                    lc_where = 125
                                    If YSUtil_CompareFilter(temp, ToText) <> 0 Then
                                        PrintEmail = True
                                    End If
                                End If
                                WriteToLog("CheckEmailFilters", "Comparing SMTP TO recipients: " & temp & " vs " & ToText & " :: " & CStr(PrintEmail))
                            End If
                        End If
                        ' The loop stops at the first matching recipient.
                        If PrintEmail = True Then
                            Exit For
                        End If

                    Next

                End If
            End If
        End If
        CheckEmailFilters = PrintEmail
        WriteToLog("CheckEmailFilters", "PassedEmailFilters: " & CStr(PrintEmail))
        Exit Function
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred at line " & lc_where & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.CPrintItem.CheckEmailFilters")
    End Function

    ''' <summary>
    ''' Returns the SMTP address of one recipient. For Exchange ("EX") address entries it is looked
    ''' up through CExtendedMAPIProperties; for any other type the recipient's Address is used as
    ''' is. A recipient without an AddressEntry returns "".
    ''' </summary>
    Private Function GetRecipientSMTPAddress(ByRef safeRecip As Redemption.SafeRecipient) As String
        On Error GoTo ErrorHandler

        Dim RecipientSMTPAddress As String = ""
        Dim myAddrEntry As AddressEntry = safeRecip.AddressEntry
        If Not myAddrEntry Is Nothing Then
            If myAddrEntry.Type = "EX" Then
                Dim mapiProperties As CExtendedMAPIProperties = New CExtendedMAPIProperties()
                RecipientSMTPAddress = mapiProperties.GetSMTPAddress(myAddrEntry)
                mapiProperties = Nothing
            Else
                'This is a standard SMTP address. We can return it without processing
                RecipientSMTPAddress = safeRecip.Address
            End If
        End If
        myAddrEntry = Nothing
        Return RecipientSMTPAddress
ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.GetRecipientSMTPAddress")
    End Function

    ''' <summary>
    ''' Resolves the sender's SMTP address from safeItem.Sender.SMTPAddress, falling back to
    ''' SenderEmailAddress when that is empty or Sender is Nothing. Both values are logged. The item
    ''' is late-bound, so any object with these members works.
    ''' </summary>
    Private Function FetchSenderSMTPAddress(ByVal safeItem As Object) As String
        On Error GoTo ErrorHandler
        Dim SenderSMTPAddress As String = ""
        If safeItem.Sender IsNot Nothing Then
            SenderSMTPAddress = safeItem.Sender.SMTPAddress
        End If

        WriteToLog("FetchSenderSMTPAddress", "SafeSender's SMTP Address: " & SenderSMTPAddress)

        If SenderSMTPAddress = "" Then
            SenderSMTPAddress = safeItem.SenderEmailAddress
        End If

        FetchSenderSMTPAddress = SenderSMTPAddress
        WriteToLog("FetchSenderSMTPAddress", "Sender's SMTP Address: " & SenderSMTPAddress)
        Exit Function

ErrorHandler:     'Error
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.FetchSenderSMTPAddress")
    End Function

    Function GetFileTextUnicode(ByVal Filename As String) As Boolean
        ' Returns True when the file holds data that is not plain ASCII.
        ' The trick is to read the file as binary, because otherwise VB
        ' doesn't see the nulls.

        Dim file_txt As String

        ' Make file_txt big enough to hold the whole file.
        file_txt = New String(" "c, 8192)

        ' Open the file.
        If Len(Dir(Filename)) = 0 Then Return True

        ' The file is read in Binary mode. FileGet fills the 8192-character buffer, so only the
        ' start of a larger file is examined.
        Dim num As Integer = FreeFile()
        FileOpen(num, Filename, OpenMode.Binary, OpenAccess.Read)
        ' Read the file.
        Dim lngFileSize As Long
        lngFileSize = LOF(num)

        ' A missing or zero-length file returns True, which the callers treat the same as
        ' non-ASCII and refuse to print.
        If lngFileSize = 0 Then
            FileClose(num)
            Return True
        End If

        FileGet(num, file_txt)
        FileClose(num)
        ' ASCII counts one byte for every character, while UTF-8 counts two or more for any
        ' character above U+007F. So "café" gives 4 against 5 and the function returns True, while
        ' plain ASCII text gives equal counts and returns False.
        Dim asciiByteCount As Integer = System.Text.Encoding.ASCII.GetByteCount(file_txt.Trim)
        Dim utf8ByteCount As Integer = System.Text.Encoding.UTF8.GetByteCount(file_txt.Trim)
        If asciiByteCount <> utf8ByteCount Then Return True

        Return False

    End Function
End Class
End Namespace
