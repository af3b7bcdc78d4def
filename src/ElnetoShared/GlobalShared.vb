Imports System.IO

Namespace ElnetoShared
    ''' <summary>State shared by a module's classes: the engine and the user's Word options.</summary>
    Public Module GlobalShared
        Public Structure WordSettings
            Public wordAppAutomationSecurity As Integer
            Public wordAppDisplayAlerts As Integer
            Public wordAppOptionsCheckSpellingAsYouType As Boolean
            Public wordAppOptionsCheckGrammarAsYouType As Boolean
            Public wordAppOptionsCheckGrammarWithSpelling As Boolean
        End Structure

        Public m_engine As ElnetoInterfaceEngine.IEngineAPI
        Public m_WordSetting As WordSettings

        ''' <summary>
        ''' Writes through CLog under the source "GlobalShared" and never touches m_engine, so it
        ''' also works while m_engine is still Nothing.
        ''' </summary>
        Public Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
            Call New CLog().SaveMessage("GlobalShared", functionName, msg)
        End Sub
    End Module

    ''' <summary>The engine's log file, Elneto.log in the app data folder: one dated line per message.</summary>
    Public Class CLog
        ''' <summary>
        ''' One lock shared by all CLog instances. Callers make a new CLog for each message, so an
        ''' instance lock would serialize nothing. Only writers in this process take it.
        ''' </summary>
        Private Shared ReadOnly s_lock As New Object

        Public Sub SaveMessage(ByVal source As String, ByVal functionName As String, ByVal msg As String)
            ' Each message becomes one tab-separated line of local time with milliseconds, source,
            ' function and text. CR and LF become spaces, so "a" CR LF "b" is written as "a  b"
            ' and never splits a line. A Nothing message leaves the text field empty.
            Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & source & vbTab & functionName & vbTab &
                If(msg, "").Replace(vbCr, " ").Replace(vbLf, " ") & Environment.NewLine
            SyncLock s_lock
                Try
                    ' AppendAllText creates the log when it is missing. An IOException or
                    ' UnauthorizedAccessException, including one from creating the app data
                    ' folder, drops the line without reaching the caller.
                    File.AppendAllText(CYSUtil.YSUtil_GetAppDataFolder() & CYSUtil.YSUtil_GetAppTitle() & ".log", line)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End Sub
    End Class
End Namespace
