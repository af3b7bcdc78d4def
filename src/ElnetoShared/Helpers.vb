Imports Microsoft.Win32

Namespace ElnetoShared
    ''' <summary>A delimited list of phrases (trimmed, empty ones dropped), counted from 0.</summary>
    Public Class CKeywords
        Private m_list As String = ""
        Private m_phrases As New List(Of String)

        Public Property KeywordListDelimiter As String = ";"

        Public Property KeywordList As String
            Get
                Return m_list
            End Get
            Set(ByVal value As String)
                m_list = If(value, "")
                ' Phrases are trimmed, so "; " also splits "a;b", and ";" splits "a; b".
                Dim delimiter As String = If(KeywordListDelimiter, "").Trim()
                If delimiter = "" Then delimiter = If(KeywordListDelimiter, ";")
                If delimiter = "" Then delimiter = ";"
                m_phrases.Clear()
                For Each phrase As String In m_list.Split({delimiter}, StringSplitOptions.None)
                    If phrase.Trim() <> "" Then m_phrases.Add(phrase.Trim())
                Next
            End Set
        End Property

        Public ReadOnly Property PhraseCount As Integer
            Get
                Return m_phrases.Count
            End Get
        End Property

        Public ReadOnly Property PhraseItem(ByVal index As Integer) As String
            Get
                Return m_phrases(index)
            End Get
        End Property
    End Class

    ''' <summary>A mail's real attachments: those not hidden (images embedded in the body are), counted from 0.</summary>
    Public Class CRealAttachments
        Private m_items As New List(Of Redemption.RDOAttachment)

        Public Property Section As String
        Public Property olApp As Microsoft.Office.Interop.Outlook.Application

        Public Function Count(ByVal rdoMail As Redemption.RDOMail) As Integer
            m_items.Clear()
            If rdoMail Is Nothing Then Return 0
            For i As Integer = 1 To rdoMail.Attachments.Count
                Dim attachment As Redemption.RDOAttachment = rdoMail.Attachments.Item(i)
                If Not attachment.Hidden Then m_items.Add(attachment)
            Next
            Return m_items.Count
        End Function

        Public Function Item(ByVal index As Integer) As Redemption.RDOAttachment
            Return m_items(index)
        End Function
    End Class

    Public Class CProcessList
        ''' <summary>Whether a process of that name (with or without ".exe") runs now.</summary>
        Public Function IsProcessRunning(ByVal name As String) As Boolean
            If name Is Nothing Then Return False
            If name.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(0, name.Length - 4)
            Dim found() As Process = Process.GetProcessesByName(name)
            For Each p As Process In found
                p.Dispose()
            Next
            If found.Length > 0 Then Return True
            ' Under Mono a program X.exe runs as the runtime ("mono X.exe"), so its command line names it.
            If Not IO.Directory.Exists("/proc") Then Return False
            For Each folder As String In IO.Directory.GetDirectories("/proc")
                Try
                    For Each arg As String In IO.File.ReadAllText(IO.Path.Combine(folder, "cmdline")).Split(ChrW(0))
                        If arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(IO.Path.GetFileNameWithoutExtension(arg), name, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                Catch ex As Exception
                    ' The process ended, or is not ours to read.
                End Try
            Next
            Return False
        End Function
    End Class

    ''' <summary>A watched folder as kept in the settings.</summary>
    Public Class CFolder
        Public Property Name As String
        Public Property EntryId As String
        Public Property StoreId As String
    End Class

    ''' <summary>One registry key at a time; methods return 0 on success as the Win32 calls do.</summary>
    Public Class CRegistry
        Private Const ERROR_FILE_NOT_FOUND As Integer = 2
        Private Const ERROR_ACCESS_DENIED As Integer = 5
        Private m_key As RegistryKey

        Public Function OpenKey(ByVal subKey As String, ByVal hive As RegistryHive, ByVal permissionCheck As RegistryKeyPermissionCheck) As Integer
            CloseKey()
            Try
                m_key = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(subKey, permissionCheck)
            Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
                Return ERROR_ACCESS_DENIED
            End Try
            Return If(m_key Is Nothing, ERROR_FILE_NOT_FOUND, 0)
        End Function

        Public Function GetLong(ByVal name As String, ByVal defaultValue As Integer) As Integer
            If m_key Is Nothing Then Return defaultValue
            Return CInt(m_key.GetValue(name, defaultValue))
        End Function

        Public Function PutLong(ByVal name As String, ByVal value As Integer) As Integer
            If m_key Is Nothing Then Return ERROR_FILE_NOT_FOUND
            Try
                m_key.SetValue(name, value, RegistryValueKind.DWord)
            Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
                Return ERROR_ACCESS_DENIED
            End Try
            Return 0
        End Function

        Public Sub CloseKey()
            If m_key IsNot Nothing Then m_key.Close()
            m_key = Nothing
        End Sub
    End Class

    Public Class CExtendedMAPIProperties
        ''' <summary>The SMTP address of an Exchange address entry, from its PR_SMTP_ADDRESS property.</summary>
        Public Function GetSMTPAddress(ByVal addressEntry As Redemption.AddressEntry) As String
            If addressEntry Is Nothing Then Return ""
            Dim value As Object = addressEntry.Fields(&H39FE001E) ' PR_SMTP_ADDRESS
            Return If(value Is Nothing, "", CStr(value))
        End Function
    End Class
End Namespace
