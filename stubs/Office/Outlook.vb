' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook). There is no Outlook here:
' one mailbox "Mailbox" with an Inbox and Drafts is kept in memory. Folder IDs are derived from the
' folder path and item IDs from a counter, so a run can be repeated.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlSaveAsType
        olMSG = 3
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olOLE = 6
    End Enum

    Public Class Application
        Private ReadOnly m_session As New [NameSpace]()

        ''' <summary>
        ''' A fixed value here; Outlook reports the version actually running.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property LanguageSettings As New LanguageSettings()

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_session
            End Get
        End Property

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            If Type <> "MAPI" Then Throw New ArgumentException("Unknown namespace " & Type)
            Return m_session
        End Function

        ''' <summary>
        ''' ItemType is ignored and a MailItem is always returned, whereas Outlook creates the kind
        ''' of item asked for.
        ''' </summary>
        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Return New MailItem(m_session.Store)
        End Function
    End Class

    Public Class LanguageSettings
        Public Function LanguageID(ByVal Id As Microsoft.Office.Core.MsoAppLanguageID) As Integer
            ' Id is ignored: every query gives the current UI culture's LCID, while Outlook
            ' answers for the setting asked for (install, UI, help and so on).
            Return CultureInfo.CurrentUICulture.LCID
        End Function
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property Store As New Store("Mailbox")

        ' Redemption's session opens this store when given MAPIOBJECT.
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Store
            End Get
        End Property

        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            Dim found As OutlookItem = Store.FindItem(EntryIDItem)
            If found Is Nothing Then Throw New COMException("The item could not be found: " & EntryIDItem)
            Return found
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
            For Each f As MAPIFolder In Store.Folders
                If f.EntryID = EntryIDFolder AndAlso (EntryIDStore Is Nothing OrElse CStr(EntryIDStore) = f.StoreID) Then Return f
            Next
            Throw New COMException("The folder could not be found: " & EntryIDFolder)
        End Function
    End Class

    Public Class COMException
        Inherits System.Runtime.InteropServices.COMException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Store
        Private m_nextId As Integer = 1
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property StoreID As String
        Public ReadOnly Property Folders As New List(Of MAPIFolder)

        Public Sub New(ByVal name As String)
            DisplayName = name
            StoreID = DerivedId("STORE", "\\" & name)
            Folders.Add(New MAPIFolder(Me, "Inbox"))
            Folders.Add(New MAPIFolder(Me, "Drafts"))
        End Sub

        Public ReadOnly Property RootPath As String
            Get
                Return "\\" & DisplayName
            End Get
        End Property

        Friend Function NextEntryId() As String
            SyncLock Me
                m_nextId += 1
                Return DerivedId("ITEM", StoreID & "/" & CStr(m_nextId - 1))
            End SyncLock
        End Function

        Public Function FindFolder(ByVal path As String) As MAPIFolder
            For Each f As MAPIFolder In Folders
                If String.Equals(f.FolderPath, path, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Public Function FindItem(ByVal entryId As String) As OutlookItem
            For Each f As MAPIFolder In Folders
                For Each i As OutlookItem In f.Items
                    If i.EntryID = entryId Then Return i
                Next
            Next
            Return Nothing
        End Function

        ' An ID as Outlook shows one: hex digits, here of a hash of the kind and the path.
        Friend Shared Function DerivedId(ByVal kind As String, ByVal path As String) As String
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(kind & ":" & path.ToLowerInvariant()))
                Return "00000000" & BitConverter.ToString(hash).Replace("-", "")
            End Using
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Store As Store
        Public ReadOnly Property Items As New Items(Me)

        Public Sub New(ByVal store As Store, ByVal name As String)
            Me.Store = store
            Me.Name = name
        End Sub

        Public ReadOnly Property FolderPath As String
            Get
                Return Store.RootPath & "\" & Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Store.DerivedId("FOLDER", FolderPath)
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Store.StoreID
            End Get
        End Property
    End Class

    Public Class Items
        Implements IEnumerable(Of OutlookItem)
        Private ReadOnly m_folder As MAPIFolder
        Private ReadOnly m_list As New List(Of OutlookItem)

        Public Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ' Outlook counts items from 1.
        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                ' A bad index throws ArgumentOutOfRangeException here, not the COM error Outlook
                ' raises.
                Return m_list(index - 1)
            End Get
        End Property

        ' Puts an item into the folder, where it gets its EntryID.
        Public Function Add(ByVal item As OutlookItem) As OutlookItem
            item.Parent = m_folder
            If String.IsNullOrEmpty(item.EntryID) Then item.EntryID = m_folder.Store.NextEntryId()
            m_list.Add(item)
            Return item
        End Function

        Public Function GetEnumerator() As IEnumerator(Of OutlookItem) Implements IEnumerable(Of OutlookItem).GetEnumerator
            Return m_list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    ' What Outlook's items have in common. TypeName of an item gives its Outlook name.
    Public MustInherit Class OutlookItem
        Private ReadOnly m_store As Store
        Public Property Subject As String = ""
        Public Property EntryID As String = ""
        Public Property MessageClass As String
        Public Property Parent As MAPIFolder
        Public Property Saved As Boolean
        Public Property UnRead As Boolean = True
        Public Property Categories As String = ""
        Public Property ReceivedTime As Date = Date.Now
        Public ReadOnly Property Attachments As New Attachments()
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()

        Protected Sub New(ByVal store As Store, ByVal messageClass As String)
            m_store = store
            Me.MessageClass = messageClass
        End Sub

        ' A new item is saved into Drafts, as Outlook does.
        Public Sub Save()
            If Parent Is Nothing Then m_store.FindFolder(m_store.RootPath & "\Drafts").Items.Add(Me)
            Saved = True
        End Sub

        Public ReadOnly Property Store As Store
            Get
                Return m_store
            End Get
        End Property
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property SentOn As Date = Date.Now
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
        Public Property ReadReceiptRequested As Boolean
        Public ReadOnly Property Recipients As New List(Of Recipient)

        Public Sub New(ByVal store As Store)
            MyBase.New(store, "IPM.Note")
        End Sub
    End Class

    ' Outlook's storage item (hidden data in a folder): AutoPrint refuses it.
    Public Class StorageItem
        Inherits OutlookItem
        Public Sub New(ByVal store As Store)
            MyBase.New(store, "IPM.Storage")
        End Sub
    End Class

    Public Class Recipient
        Public Property Name As String = ""
        Public Property Address As String = ""
        ' 1 = To, 2 = CC, 3 = BCC
        Public Property Type As Integer = 1
        ' "SMTP", or "EX" for an Exchange user whose SMTP address is SmtpAddress.
        Public Property AddressType As String = "SMTP"
        Public Property SmtpAddress As String = ""
    End Class

    ''' <summary>
    ''' Indexed from 0 like any List, unlike Outlook's Attachments, which count from 1.
    ''' </summary>
    Public Class Attachments
        Inherits List(Of Attachment)
    End Class

    Public Class Attachment
        Public Property FileName As String = ""
        Public Property DisplayName As String = ""
        Public Property Type As OlAttachmentType = OlAttachmentType.olByValue
        ' An image shown in the body rather than attached.
        Public Property Hidden As Boolean
        Public Property Data As Byte() = New Byte() {}

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetProperty(ByVal SchemaName As String) As Object
            ' Only values set through SetProperty can be read; Outlook also returns the MAPI
            ' properties every item already has.
            If Not m_values.ContainsKey(SchemaName) Then Throw New COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
            Return m_values(SchemaName)
        End Function

        Public Sub SetProperty(ByVal SchemaName As String, ByVal Value As Object)
            m_values(SchemaName) = Value
        End Sub
    End Class

    ''' <summary>
    ''' No members here, unlike Outlook's Explorer and Inspector.
    ''' </summary>
    Public Class Explorer
    End Class

    Public Class Inspector
    End Class
End Namespace
