' Replaces ComponentOne's C1Zip (C1.C1Zip): reading a zip file's entries and extracting them,
' over System.IO.Compression. Whether an entry is encrypted is read from the zip's central
' directory, which ZipArchive does not expose.
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip
    Public Class C1ZipFile
        Private ReadOnly m_archive As ZipArchive
        Public ReadOnly Property Entries As C1ZipEntryCollection

        Public Sub New(ByVal fileName As String)
            m_archive = ZipFile.OpenRead(fileName)
            Dim flags As List(Of Integer) = CentralDirectoryFlags(fileName)
            Dim list As New List(Of C1ZipEntry)
            For i As Integer = 0 To m_archive.Entries.Count - 1
                ' The encryption bit is matched to entries by position. When no flags were read
                ' (no end record found, or a directory offset past the file's end), every entry
                ' reports not encrypted, whatever its real flag.
                list.Add(New C1ZipEntry(m_archive.Entries(i), i < flags.Count AndAlso (flags(i) And 1) <> 0))
            Next
            Entries = New C1ZipEntryCollection(list)
        End Sub

        Public Shared Function IsZipFile(ByVal fileName As String) As Boolean
            Try
                Using ZipFile.OpenRead(fileName)
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Close()
            m_archive.Dispose()
        End Sub

        ' The general purpose flags of the central directory's entries, in order (bit 0: encrypted).
        ' Empty for a zip64 directory, which keeps its offset elsewhere.
        Private Shared Function CentralDirectoryFlags(ByVal fileName As String) As List(Of Integer)
            Dim flags As New List(Of Integer)
            Dim data As Byte() = File.ReadAllBytes(fileName)
            Dim eocd As Integer = data.Length - 22
            While eocd >= 0 AndAlso BitConverter.ToUInt32(data, eocd) <> &H6054B50UI
                eocd -= 1
            End While
            If eocd < 0 Then Return flags
            Dim count As Integer = BitConverter.ToUInt16(data, eocd + 10)
            Dim pos As Long = BitConverter.ToUInt32(data, eocd + 16)
            For i As Integer = 1 To count
                If pos + 46 > data.Length OrElse BitConverter.ToUInt32(data, CInt(pos)) <> &H2014B50UI Then Exit For
                flags.Add(BitConverter.ToUInt16(data, CInt(pos) + 8))
                pos += 46 + BitConverter.ToUInt16(data, CInt(pos) + 28) + BitConverter.ToUInt16(data, CInt(pos) + 30) + BitConverter.ToUInt16(data, CInt(pos) + 32)
            Next
            Return flags
        End Function
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly m_list As List(Of C1ZipEntry)

        Friend Sub New(ByVal list As List(Of C1ZipEntry))
            m_list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ' From 0.
        Default Public ReadOnly Property Item(ByVal index As Integer) As C1ZipEntry
            Get
                Return m_list(index)
            End Get
        End Property
    End Class

    Public Class C1ZipEntry
        Private ReadOnly m_entry As ZipArchiveEntry
        Public ReadOnly Property IsEncrypted As Boolean

        Friend Sub New(ByVal entry As ZipArchiveEntry, ByVal encrypted As Boolean)
            m_entry = entry
            IsEncrypted = encrypted
        End Sub

        ' The path inside the zip.
        Public ReadOnly Property FileName As String
            Get
                Return m_entry.FullName
            End Get
        End Property

        ' Directory for a folder entry; Archive or Normal for a file, from its MS-DOS attributes.
        Public ReadOnly Property Attributes As FileAttributes
            Get
                Dim ext As Integer = m_entry.ExternalAttributes
                If m_entry.FullName.EndsWith("/") OrElse m_entry.FullName.EndsWith("\") OrElse (ext And &H10) <> 0 OrElse ((ext >> 16) And &HF000) = &H4000 Then Return FileAttributes.Directory
                Return If((ext And &H20) <> 0, FileAttributes.Archive, FileAttributes.Normal)
            End Get
        End Property

        Public Sub Extract(ByVal destFileName As String)
            ' This stub has no password to apply, so an encrypted entry is not decrypted, unlike
            ' C1Zip, which uses the zip file's Password.
            m_entry.ExtractToFile(destFileName, True)
        End Sub
    End Class
End Namespace
