' Reads a user's Word options through COM automation into the public WordOptions structure.
' GetUserWordSettings starts a Word instance, copies automation security, the alert level and
' three proofing options, then quits Word and releases the COM object. Starting Word is tried up
' to ten times, with a pause and a garbage collection when the RPC server is unavailable.
Imports ElnetoShared

Public Class WordSettting
    Public Structure WordStartup
        Public wordAppAutomationSecurity As Integer
        Public wordAppDisplayAlerts As Integer
        Public wordAppOptionsCreateBackup As Boolean
        Public wordAppOptionsSaveInterval As Integer
        Public wordAppOptionsCheckSpellingAsYouType As Boolean
        Public wordAppOptionsCheckGrammarAsYouType As Boolean
        Public wordAppOptionsCheckGrammarWithSpelling As Boolean
    End Structure
    Public WordOptions As New WordStartup

    Public Function GetUserWordSettings() As Boolean
        Dim timeOutCounter As Integer = 0
        Dim MyWordApp As Microsoft.Office.Interop.Word.Application = Nothing
        Dim iResult As Boolean = False
        Dim iWhere As Integer = 10
        ' Loops until one start of Word succeeds or ten starts have failed. A failure while
        ' reading options still counts as success, so the loop ends with whatever fields were
        ' copied before the error.
        While (iResult = False And timeOutCounter < 10)
            Try
                MyWordApp = New Microsoft.Office.Interop.Word.Application
                iWhere = 20
                Try
                    WordOptions.wordAppAutomationSecurity = MyWordApp.AutomationSecurity
                    WordOptions.wordAppDisplayAlerts = MyWordApp.DisplayAlerts
                    WordOptions.wordAppOptionsCheckSpellingAsYouType = MyWordApp.Options.CheckSpellingAsYouType
                    WordOptions.wordAppOptionsCheckGrammarAsYouType = MyWordApp.Options.CheckGrammarAsYouType
                    WordOptions.wordAppOptionsCheckGrammarWithSpelling = MyWordApp.Options.CheckGrammarWithSpelling
                Catch ex As Exception
                    Dim strMsg As String = "Error occurred at " & CStr(iWhere) + ".  Reason: " & ex.Message
                    YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "AutoPrint.GetUserWordSettings")
                End Try
                iResult = True
            Catch ex As Exception
                ' For the RPC message, the loop pumps messages, waits one second and forces a full
                ' collection before the next attempt; other errors retry without waiting.
                If ex.Message.Contains("The RPC server is unavailable") Then
                    Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    GC.Collect(GC.MaxGeneration)
                End If
                YSUtil_MsgBox("Error occurred at " & CStr(iWhere) + ".  Reason: " & ex.Message, MsgBoxResult.Ok, "AutoPrint.GetUserWordSettings")
                timeOutCounter += 1
            End Try
        End While

        iWhere = 30
        Application.DoEvents()
        Try
            If Not (MyWordApp Is Nothing) Then
                ' Quit(False) closes Word without saving; if all ten starts failed, MyWordApp is
                ' Nothing and this step is skipped.
                MyWordApp.Quit(False)
            End If
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "AutoPrint.CloseWord")
        End Try

        iWhere = 40
        Try
            YSUtil_DestroyComObject(MyWordApp)
            MyWordApp = Nothing
            iWhere = 50
            GC.Collect()
            ' iResult is set here whatever the loop's outcome, so the return value reports only
            ' whether releasing the COM object threw.
            iResult = True
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred at line " & iWhere & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "AutoPrint.CloseWord")
            iResult = False
        End Try
        Return iResult
    End Function

End Class
