Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace ElnetoShared
    ''' <summary>
    ''' The engine's utility functions shared by its modules.
    ''' </summary>
    Public Module CYSUtil
        Private m_tempCounter As Integer = Environment.TickCount And &HFFFF

        ''' <summary>
        ''' The module runs unattended inside Outlook: the message goes to the log, no window is shown.
        ''' </summary>
        Public Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "") As MsgBoxResult
            Call New CLog().SaveMessage("MsgBox", title, prompt)
            Return MsgBoxResult.Ok
        End Function

        ''' <summary>The engine's title: the application name of every GetSetting/SaveSetting.</summary>
        Public Function YSUtil_GetAppTitle() As String
            Return "Elneto"
        End Function

        ''' <summary>The engine's folder under the user's application data, created when missing, with a trailing separator.</summary>
        Public Function YSUtil_GetAppDataFolder() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return WithSeparator(folder)
        End Function

        ''' <summary>The user's temp folder, or the Documents folder when useDocument is True, with a trailing separator.</summary>
        Public Function YSUtil_GetUserTempFolder(ByVal useDocument As Boolean) As String
            Dim folder As String = ""
            If useDocument Then folder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            If folder = "" Then folder = Path.GetTempPath()
            Return WithSeparator(folder)
        End Function

        ''' <summary>
        ''' A new path in the temp folder ending in ".tmp". No file of that base name exists with any
        ''' extension, so callers may swap ".tmp" for their own.
        ''' </summary>
        Public Function YSUtil_GetTempFileName(ByVal prefix As String) As String
            Dim name As String
            Do
                name = prefix & (System.Threading.Interlocked.Increment(m_tempCounter) And &HFFFFFF).ToString("X4")
            Loop Until IsFreeTempName(name)
            Return YSUtil_GetUserTempFolder(False) & name & ".tmp"
        End Function

        ''' <summary>As YSUtil_GetTempFileName, the name made from a new GUID.</summary>
        Public Function YSUtil_GetTempFileNameGUID(ByVal prefix As String) As String
            Dim name As String
            Do
                name = prefix & Guid.NewGuid().ToString("D").ToUpperInvariant()
            Loop Until IsFreeTempName(name)
            Return YSUtil_GetUserTempFolder(False) & name & ".tmp"
        End Function

        Private Function IsFreeTempName(ByVal baseName As String) As Boolean
            Return Directory.GetFiles(YSUtil_GetUserTempFolder(False), baseName & ".*").Length = 0 AndAlso Not File.Exists(YSUtil_GetUserTempFolder(False) & baseName)
        End Function

        Private Function WithSeparator(ByVal folder As String) As String
            If Not folder.EndsWith(Path.DirectorySeparatorChar) Then folder &= Path.DirectorySeparatorChar
            Return folder
        End Function

        ''' <summary>The name with every character a file name cannot hold (here or on Windows) replaced by "_".</summary>
        Public Function YSUtil_MakeValidFileName(ByVal name As String) As String
            Dim invalid As String = New String(Path.GetInvalidFileNameChars()) & "<>:""/\|?*"
            Dim sb As New StringBuilder(If(name, ""))
            For i As Integer = 0 To sb.Length - 1
                If AscW(sb(i)) < 32 OrElse invalid.IndexOf(sb(i)) >= 0 Then sb(i) = "_"c
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The encoding that the file's byte-order mark names, else the default.</summary>
        Public Function YSUtil_GetFileEncoding(ByVal filePath As String) As Encoding
            Dim bom(3) As Byte
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                fs.Read(bom, 0, 4)
            End Using
            If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then Return New UTF8Encoding(True)
            If bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then Return Encoding.UTF32
            If bom(0) = &HFF AndAlso bom(1) = &HFE Then Return Encoding.Unicode
            If bom(0) = &HFE AndAlso bom(1) = &HFF Then Return Encoding.BigEndianUnicode
            If bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then Return New UTF32Encoding(True, True)
            Return Encoding.Default
        End Function

        ''' <summary>
        ''' Non-zero when the text matches the filter: patterns separated by ";". A pattern with
        ''' wildcards (* ?) must match the whole text, one without must occur in it. Case is ignored.
        ''' </summary>
        Public Function YSUtil_CompareFilter(ByVal text As String, ByVal filter As String) As Integer
            Dim subject As String = If(text, "").ToLowerInvariant()
            Dim patterns() As String = If(filter, "").ToLowerInvariant().Split(";"c)
            For i As Integer = 0 To patterns.Length - 1
                Dim pattern As String = patterns(i).Trim()
                If pattern = "" Then Continue For
                If pattern.IndexOfAny({"*"c, "?"c}) >= 0 Then
                    ' Only * and ? are wildcards: [ and # are matched as themselves.
                    If subject Like pattern.Replace("[", "[[]").Replace("#", "[#]") Then Return i + 1
                ElseIf subject.Contains(pattern) Then
                    Return i + 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>The GUID made of the MD5 of the text's UTF-8 bytes.</summary>
        Public Function YSUtil_GetMD5FromStringConvertToGUID(ByVal text As String) As Guid
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))))
            End Using
        End Function

        ''' <summary>Releases a COM object; anything else is left alone.</summary>
        Public Sub YSUtil_DestroyComObject(ByVal obj As Object)
            If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
        End Sub

        ''' <summary>The Outlook (or Redemption) type name of an item: "MailItem", "PostItem", "RDOMail"...</summary>
        Public Function OutlookTypeName(ByVal obj As Object) As String
            Return TypeName(obj)
        End Function

        ''' <summary>
        ''' Loads the section's language strings from "&lt;section&gt;.lng" (id=text lines) in the app
        ''' data folder; the dictionary is created when Nothing and stays empty without the file.
        ''' </summary>
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal section As String)
            If strings Is Nothing Then strings = New Dictionary(Of String, String)
            Dim file As String = YSUtil_GetAppDataFolder() & section & ".lng"
            If Not IO.File.Exists(file) Then Return
            For Each line As String In IO.File.ReadAllLines(file)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then strings(line.Substring(0, eq).Trim()) = line.Substring(eq + 1)
            Next
        End Sub

        ''' <summary>The language text for a control id, "" when there is none.</summary>
        Public Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal id As String) As String
            Dim text As String = Nothing
            If strings IsNot Nothing AndAlso id IsNot Nothing AndAlso strings.TryGetValue(id, text) Then Return text
            Return ""
        End Function

        ''' <summary>The user name kept with the volume licence in the engine's settings, "" when there is none.</summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return GetSetting(YSUtil_GetAppTitle(), "VolumeLicenses", "UserName", "")
        End Function

        ''' <summary>
        ''' Waits, at most about 10 seconds, until the file exists and can be opened alone. False
        ''' (and a log line under the section) when it gives up.
        ''' </summary>
        Public Function WaitForFile(ByVal filePath As String, ByVal section As String, ByVal friendlyName As String) As Boolean
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            Do
                Try
                    If File.Exists(filePath) Then
                        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.None)
                        End Using
                        Return True
                    End If
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
                If Date.UtcNow >= deadline Then Exit Do
                System.Threading.Thread.Sleep(100)
            Loop
            Call New CLog().SaveMessage(section, "WaitForFile", friendlyName & ": gave up waiting for " & filePath)
            Return False
        End Function
    End Module
End Namespace
