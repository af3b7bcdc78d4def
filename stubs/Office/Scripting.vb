' Stand-in for the Microsoft Scripting Runtime (Scripting.FileSystemObject, TextStream) over
' System.IO. As FileSystemObject does by default, text is read and written as ANSI, here Latin-1,
' which keeps every byte of the file.
Imports System.IO
Imports Microsoft.Office.Core

Namespace Scripting
    Public Enum IOMode
        ForReading = 1
        ForWriting = 2
    End Enum

    Public Class FileSystemObject
        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Global.Scripting.IOMode = Global.Scripting.IOMode.ForReading, Optional ByVal Create As Boolean = False) As TextStream
            If Not File.Exists(FileName) AndAlso (IOMode = Global.Scripting.IOMode.ForReading OrElse Not Create) Then
                Throw New FileNotFoundException("File not found", FileName)
            End If
            Return New TextStream(FileName, IOMode)
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly m_reader As StreamReader
        Private ReadOnly m_writer As StreamWriter

        Friend Sub New(ByVal file As String, ByVal mode As IOMode)
            ' Only ForReading and ForWriting exist; ReadAll on a writing stream throws
            ' NullReferenceException rather than the runtime's Bad file mode error.
            If mode = IOMode.ForReading Then
                m_reader = New StreamReader(file, OfficeFiles.Latin1)
            Else
                m_writer = New StreamWriter(file, False, OfficeFiles.Latin1)
            End If
        End Sub

        Public Function ReadAll() As String
            Return m_reader.ReadToEnd()
        End Function

        Public Sub Write(ByVal Text As String)
            m_writer.Write(Text)
        End Sub

        Public Sub Close()
            If m_reader IsNot Nothing Then m_reader.Dispose()
            If m_writer IsNot Nothing Then m_writer.Dispose()
        End Sub
    End Class
End Namespace
