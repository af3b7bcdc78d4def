' Replaces the Redemption MAPI library (ProgIds SSOutlook.*): the session, folders, stores,
' address entries, recipients and attachments, as views over the Outlook stand-in's store
' (stubs/Office/Outlook.vb). The mail itself is in RDOMail.vb.
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption
    ''' <summary>
    ''' Session, folder, recipient and attachment classes wrap objects from the Outlook interop
    ''' store and pass their properties through, and RDOList builds an item only when its indexer is
    ''' read.
    ''' </summary>
    Public Enum rdoDefaultFolders
        olFolderDrafts = 16
    End Enum

    Public Enum rdoSaveAsType
        olMSG = 3
        olHTML = 5
        olRFC822 = 1024
        olTNEF = 1025
        olMHTMLWithAddresses = 1031
    End Enum

    Public Enum rdoAttachmentType
        olByValue = 1
        olOLE = 6
    End Enum

    Public Enum TxStoreKind
        skPrimaryStore = 1
        skDelegateExchangeMailbox = 2
    End Enum

    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_store As Outlook.Store

        ' Outlook's NameSpace.MAPIOBJECT: the stand-in's Store.
        Public Property MAPIOBJECT As Object
            Get
                Return m_store
            End Get
            Set(ByVal value As Object)
                m_store = DirectCast(value, Outlook.Store)
            End Set
        End Property

        Private ReadOnly Property Store As Outlook.Store
            Get
                If m_store Is Nothing Then Throw New COMException("The RDO session is not logged on: MAPIOBJECT is not set.")
                Return m_store
            End Get
        End Property

        ' A signed or encrypted item comes back as an RDOEncryptedMessage.
        Public Function GetRDOObjectFromOutlookObject(ByVal OutlookObject As Object, Optional ByVal signed As Boolean = False) As RDOMail
            Dim item As Outlook.OutlookItem = DirectCast(OutlookObject, Outlook.OutlookItem)
            Return If(signed, New RDOEncryptedMessage(item), New RDOMail(item))
        End Function

        ' Nothing when no item of the store has this EntryID.
        Public Function GetMessageFromID(ByVal EntryIDMessage As String) As RDOMail
            ' An unknown EntryID gives Nothing in this stub, whereas Redemption raises a COM error
            ' for it.
            Dim item As Outlook.OutlookItem = Store.FindItem(EntryIDMessage)
            Return If(item Is Nothing, Nothing, New RDOMail(item))
        End Function

        ' Nothing when no folder has this path (e.g. "\\Mailbox\Inbox").
        Public Function GetFolderFromPath(ByVal FolderPath As String) As RDOFolder
            Dim f As Outlook.MAPIFolder = Store.FindFolder(FolderPath)
            Return If(f Is Nothing, Nothing, New RDOFolder(f))
        End Function

        Public Function GetDefaultFolder(ByVal FolderType As rdoDefaultFolders) As RDOFolder
            ' Only the Drafts folder can be had here, and any other folder type throws, whereas
            ' Redemption also resolves the other default folders.
            If FolderType <> rdoDefaultFolders.olFolderDrafts Then Throw New COMException("No default folder " & CInt(FolderType))
            Return GetFolderFromPath(Store.RootPath & "\Drafts")
        End Function

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                ' The user here is just the Windows account name with an empty SMTP address,
                ' unlike Redemption, which gives the mailbox owner's address entry.
                Return New RDOAddressEntry(Environment.UserName, "")
            End Get
        End Property
    End Class

    ' MAPI clean-up at shutdown: this library holds no MAPI resources, so there is nothing to free.
    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        Public Sub Cleanup()
        End Sub
    End Class

    Public Class RDOFolder
        Private ReadOnly m_folder As Outlook.MAPIFolder

        Friend Sub New(ByVal folder As Outlook.MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property EntryID As String
            Get
                Return m_folder.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return m_folder.StoreID
            End Get
        End Property

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(m_folder.Items)
            End Get
        End Property
    End Class

    ' Redemption's collections, counted from 1: each item a view made when it is asked for.
    Public Class RDOList(Of T)
        Private ReadOnly m_count As Func(Of Integer)
        Private ReadOnly m_item As Func(Of Integer, T)

        Friend Sub New(ByVal count As Func(Of Integer), ByVal item As Func(Of Integer, T))
            m_count = count
            m_item = item
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_count()
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return m_item(Index)
            End Get
        End Property
    End Class

    Public Class RDOItems
        Inherits RDOList(Of RDOMail)

        Friend Sub New(ByVal items As Outlook.Items)
            MyBase.New(Function() items.Count, Function(i) New RDOMail(DirectCast(items(i), Outlook.OutlookItem)))
        End Sub
    End Class

    Public Class RDOStore
        Public ReadOnly Property StoreKind As TxStoreKind

        Friend Sub New(ByVal kind As TxStoreKind)
            StoreKind = kind
        End Sub
    End Class

    ' Another user's mailbox opened as a delegate.
    Public Class RDOExchangeMailboxStore
        Inherits RDOStore
        Public ReadOnly Property Owner As RDOAddressEntry

        Friend Sub New(ByVal owner As RDOAddressEntry)
            MyBase.New(TxStoreKind.skDelegateExchangeMailbox)
            Me.Owner = owner
        End Sub
    End Class

    Public Class RDOAddressEntry
        Public ReadOnly Property Name As String
        Public ReadOnly Property SMTPAddress As String

        Friend Sub New(ByVal name As String, ByVal smtpAddress As String)
            Me.Name = name
            Me.SMTPAddress = smtpAddress
        End Sub
    End Class

    ' The address entry of a recipient (Redemption's Safe* address entry).
    Public Class AddressEntry
        Private ReadOnly m_recip As Outlook.Recipient

        Friend Sub New(ByVal recip As Outlook.Recipient)
            m_recip = recip
        End Sub

        ' "SMTP", or "EX" for an Exchange user.
        Public ReadOnly Property Type As String
            Get
                Return m_recip.AddressType
            End Get
        End Property

        ' MAPI properties by tag; PR_SMTP_ADDRESS (&H39FE001E, or its Unicode &H39FE001F) is the one kept.
        Public ReadOnly Property Fields(ByVal PropTag As Integer) As Object
            Get
                If (PropTag And &HFFFF0000) <> &H39FE0000 Then Return Nothing
                Return If(String.IsNullOrEmpty(m_recip.SmtpAddress), m_recip.Address, m_recip.SmtpAddress)
            End Get
        End Property
    End Class

    Public Class SafeRecipient
        Private ReadOnly m_recip As Outlook.Recipient

        Friend Sub New(ByVal recip As Outlook.Recipient)
            m_recip = recip
        End Sub

        ' 1 = To, 2 = CC, 3 = BCC
        Public ReadOnly Property Type As Integer
            Get
                Return m_recip.Type
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_recip.Address
            End Get
        End Property

        Public ReadOnly Property AddressEntry As AddressEntry
            Get
                Return New AddressEntry(m_recip)
            End Get
        End Property
    End Class

    Public Class RDOAttachment
        Private ReadOnly m_att As Outlook.Attachment

        Friend Sub New(ByVal att As Outlook.Attachment)
            m_att = att
        End Sub

        Public ReadOnly Property Type As rdoAttachmentType
            Get
                Return CType(m_att.Type, rdoAttachmentType)
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return m_att.FileName
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return m_att.DisplayName
            End Get
        End Property

        ' An image shown in the body rather than attached.
        Public ReadOnly Property Hidden As Boolean
            Get
                Return m_att.Hidden
            End Get
        End Property

        Public Sub SaveAsFile(ByVal Path As String)
            m_att.SaveAsFile(Path)
        End Sub
    End Class
End Namespace
