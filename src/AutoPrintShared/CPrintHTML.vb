' Prints an HTML file by opening it read-only in Word through COM automation, applying the stored
' margins, orientation and printer settings, and printing it in the foreground. The public method
' uses only the Word path. A second path loads the file in a WebBrowser control and prints it from
' the DocumentCompleted handler. While that happens, a loop polls the shared m_keepGoing flag
' until the handler clears it or about five seconds pass.
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports ElnetoShared

Namespace AutoPrintShared
Public Class CPrintHTML
#Region "Member variables"
    ''' <summary>
    ''' Declared WithEvents so m_ie_DocumentCompleted is wired to it; it is created on first use and
    ''' reused on later calls.
    ''' </summary>
    Private WithEvents m_ie As System.Windows.Forms.WebBrowser
    ''' <summary>
    ''' Shared between the wait loop and the DocumentCompleted handler. Either one clearing it ends
    ''' the wait.
    ''' </summary>
    Private m_keepGoing As Boolean
#End Region 'Member variables

#Region "API Definitions"
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
#End Region 'API Definitions

#Region "Public methods"
    ''' <summary>
    ''' Returns True only once Word has accepted the print call. Errors are reported by message box,
    ''' not thrown.
    ''' </summary>
    Public Function PrintHTML(ByVal strPath As String, ByVal Options As CPrintItem.Options) As Boolean
        Return PrintHTMLWithWord(strPath, Options)
    End Function
#End Region 'Public methods

#Region "Private methods"
    Private Function PrintHTMLWithWord(ByVal strPath As String, ByVal Options As CPrintItem.Options) As Boolean
        On Error GoTo ErrorHandler
        Dim wrdRange As Microsoft.Office.Interop.Word.WdPrintOutRange
        Dim bSuccess As Boolean = False
        ' A stage marker reported by the error handler, not a real source line number.
        Dim nLineNumber As Integer = 2

        GlobalShared.WriteToLog("PrintHTMLW", "Preparing to print " & strPath)

        Dim printerSettings As PrinterSettings
        Dim pageSettings As PageSettings


        'Get the page settings.
        nLineNumber = 4
        Dim cSettingsHandler As CPrinterSettings = New CPrinterSettings
        ' Page settings supply margins and orientation; printer settings supply printer name,
        ' copies, page range, collation and duplex.
        pageSettings = cSettingsHandler.FetchPageSettings(False)
        printerSettings = cSettingsHandler.FetchPrinterSettings(False)
        cSettingsHandler = Nothing

        nLineNumber = 6
        'Start Word.
        Dim appWORD As Microsoft.Office.Interop.Word.Application = New Microsoft.Office.Interop.Word.Application
        Dim wrdDoc As Microsoft.Office.Interop.Word.Document

        If Not appWORD Is Nothing Then
            nLineNumber = 8
            ' Suppresses Word dialogs that would otherwise block an unattended run.
            appWORD.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone

            'Set the default printer.
            With printerSettings
                ' DoNotSetAsSysDefault:=1 points Word at this printer without changing the system
                ' default printer.
                appWORD.WordBasic.FilePrintSetup(Printer:=.PrinterName, DoNotSetAsSysDefault:=1)
            End With

            'Launch the Word document.
            nLineNumber = 10
            ' Opened read-only and kept out of the recent-files list. The page break and margin
            ' changes below are never saved, because the document is closed with False.
            wrdDoc = appWORD.Documents.OpenNoRepairDialog(strPath, False, True, False, Visible:=True)
            If Not wrdDoc Is Nothing Then
                nLineNumber = 12
                'Move the cursor to the beginning of the document.
                wrdDoc.ActiveWindow.Selection.HomeKey(Microsoft.Office.Interop.Word.WdUnits.wdStory, Microsoft.Office.Interop.Word.WdMovementType.wdMove)

                'Insert the page break.
                wrdDoc.ActiveWindow.Selection.InsertBreak()

                'Change page margins.
                Dim docSetup As Microsoft.Office.Interop.Word.PageSetup
                docSetup = wrdDoc.PageSetup
                ' The result is ignored. A margin failure shows a message, but orientation and
                ' printing still go ahead.
                ChangeMargins(wrdDoc, pageSettings, appWORD)

                If pageSettings.Landscape Then
                    docSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientLandscape
                Else
                    docSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientPortrait
                End If

                'Print the Word Document.
                nLineNumber = 14
                Dim bCollate As Boolean = printerSettings.Collate
                Dim iNumCopies As Int16 = printerSettings.Copies
                Dim iFromPage As Integer = printerSettings.FromPage
                Dim iToPage As Integer = printerSettings.ToPage
                ' For example, FromPage 2 and ToPage 5 give "2-5". Word applies it when the range
                ' is wdPrintRangeOfPages.
                Dim sPageRange As String = iFromPage & "-" & iToPage
                Dim iDuplex As Duplex = printerSettings.Duplex

                ' If PrintRange matches none of these four, wrdRange keeps its default of 0, which
                ' is wdPrintAllDocument.
                If printerSettings.PrintRange = PrintRange.SomePages Then
                    wrdRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintRangeOfPages
                ElseIf printerSettings.PrintRange = PrintRange.AllPages Then
                    wrdRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintAllDocument
                ElseIf printerSettings.PrintRange = PrintRange.CurrentPage Then
                    wrdRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintCurrentPage
                ElseIf printerSettings.PrintRange = PrintRange.Selection Then
                    wrdRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintSelection
                End If

                'Print
                nLineNumber = 20
                ' In the foreground, so that closing the document and quitting Word below cancel no job.
                wrdDoc.PrintOut(Background:=False, Range:=wrdRange, Copies:=iNumCopies, Pages:=sPageRange, Collate:=bCollate, ActivePrinterMacGX:=iDuplex)
                nLineNumber = 22
                ' Set before closing, so a failure in Close still returns True through the error
                ' handler.
                bSuccess = True
                GlobalShared.WriteToLog("PrintHTMLW", "Successfully printed " & strPath)
                'Close the Word Document.
                wrdDoc.Close(False)
            End If

            ' Word is quit and released only when it holds no open documents.
            If appWORD.Documents.Count = 0 Then
                'Quit and clear memory associated with the wrdApp
                appWORD.Quit(False)
                CYSUtil.YSUtil_DestroyComObject(appWORD)
            End If
        End If
        wrdDoc = Nothing
        appWORD = Nothing
        Return bSuccess

' Errors after bSuccess is set still return True. The document is closed and Word quit here too.
ErrorHandler:
        ' nLineNumber shows which stage failed, for example 10 if opening the file threw.
        CYSUtil.YSUtil_MsgBox("Error occurred at line & " & nLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintHTMLW")
        ' wrdDoc is still Nothing when the failure came before the document opened.
        If Not wrdDoc Is Nothing Then wrdDoc.Close(False)
        If Not appWORD Is Nothing AndAlso appWORD.Documents.Count = 0 Then
            appWORD.Quit(False)
            CYSUtil.YSUtil_DestroyComObject(appWORD)
        End If
        Return bSuccess
    End Function

    Private Function ChangeMargins(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document, ByVal myPageSettings As PageSettings, ByVal myWordApp As Microsoft.Office.Interop.Word.Application) As Boolean
        Try
            ' PageSettings margins are in hundredths of an inch. A Top of 100 becomes 1.0 inch,
            ' which InchesToPoints turns into 72 points.
            myWordDoc.PageSetup.TopMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Top / 100I))
            myWordDoc.PageSetup.LeftMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Left / 100I))
            myWordDoc.PageSetup.RightMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Right / 100I))
            myWordDoc.PageSetup.BottomMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Bottom / 100I))
        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.ChangeMargins")
            Return False
        End Try

        Return True

    End Function

    Private Function PrintHTMLWithIE(ByVal strPath As String, ByVal Options As CPrintItem.Options) As Boolean
        On Error GoTo ErrorHandler
        Dim bSuccess As Boolean = False
        ' Set before navigating, so a DocumentCompleted event that fires during the wait can end
        ' it.
        m_keepGoing = True
        Dim nLineNumber As Integer = 2
        If m_ie Is Nothing Then
            m_ie = New System.Windows.Forms.WebBrowser
        End If

        nLineNumber = 4
        ' strPath must form a valid absolute URI, or the Uri constructor throws into the error
        ' handler.
        m_ie.Navigate(New System.Uri(strPath))

        nLineNumber = 6
        Call WaitForHTMLReadyStateComplete()
        ' Returns True once the wait ends, whether the handler printed or the five-second timeout
        ' ran out.
        Return True

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line & " & nLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrint.PrintHTMLN")
        Return bSuccess
    End Function

    Private Sub m_ie_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles m_ie.DocumentCompleted
        On Error GoTo ErrorHandler

        GlobalShared.WriteToLog("DocumentComplete", "URL: " & e.Url.ToString)
        ' Prints through the browser with its own settings; the stored printer settings used by
        ' the Word path are not applied here.
        m_ie.Print()
        GlobalShared.WriteToLog("DocumentComplete", "Successfully printed HTML attachment")
        ' Clearing the flag lets WaitForHTMLReadyStateComplete leave its loop on its next pass.
        m_keepGoing = False

        Exit Sub
ErrorHandler:
        Dim sMessage As String
        sMessage = "Error occurred at line " & Erl() & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMessage, , "AutoPrint.DocumentComplete")
    End Sub

    ''' <summary>
    ''' With ieDocument omitted, only the DocumentCompleted handler or the timeout can end the loop.
    ''' </summary>
    Private Sub WaitForHTMLReadyStateComplete(Optional ByRef ieDocument As Object = Nothing)
        On Error Resume Next

        ' Wait for IE to report its ReadyState as complete. (callback of DocumentCompleted event)
        Dim nTimeOutSecs As Integer
        Dim iEventStartTime As Date

        iEventStartTime = Now
        Do While m_keepGoing
            If Not (ieDocument Is Nothing) Then
                ' Late-bound ReadyState check. Under On Error Resume Next, a failing lookup simply
                ' leaves the flag unchanged.
                If ieDocument.ReadyState = "complete" Then
                    m_keepGoing = False
                End If
            End If
            If m_keepGoing = True Then
                ' Whole seconds since the wait began. The loop stops once more than 5 have passed,
                ' that is at 6.
                nTimeOutSecs = DateDiff(DateInterval.Second, iEventStartTime, Now)
                If nTimeOutSecs > 5 Then
                    m_keepGoing = False
                End If
            End If
            ' Pumps messages so navigation proceeds and DocumentCompleted can fire on this thread.
            ' Without it, the loop would spin until the timeout.
            Application.DoEvents()
        Loop
    End Sub
#End Region 'Private methods
End Class
End Namespace
