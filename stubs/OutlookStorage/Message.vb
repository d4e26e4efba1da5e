' Stand-in for iwantedue.OutlookStorage: reads Outlook .msg files by handing each member to the
' NuGet package MsgReader (MsgReader.Outlook.Storage.Message).
Imports System.IO
Imports MsgReader.Outlook

Namespace iwantedue.OutlookStorage

    Public Class Message
        Implements IDisposable

        Private ReadOnly moMessage As Storage.Message
        ' Built on first use, since callers index these lists inside loops.
        Private moRecipients As List(Of Recipient)
        Private moAttachments As List(Of Attachment)
        Private moMessages As List(Of Message)

        ''' <summary>
        ''' The stream is copied first, since callers dispose it before they read the message.
        ''' </summary>
        Public Sub New(ByVal oStream As Stream)
            Dim oCopy As New MemoryStream
            oStream.CopyTo(oCopy)
            oCopy.Position = 0
            moMessage = New Storage.Message(oCopy, FileAccess.Read, False)
        End Sub

        Private Sub New(ByVal oMessage As Storage.Message)
            moMessage = oMessage
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return moMessage.Subject
            End Get
        End Property

        ''' <summary>The sender's display name, else the sender's address.</summary>
        Public ReadOnly Property From As String
            Get
                If moMessage.Sender Is Nothing Then Return ""
                Return If(String.IsNullOrEmpty(moMessage.Sender.DisplayName), moMessage.Sender.Email, moMessage.Sender.DisplayName)
            End Get
        End Property

        ''' <summary>The sender's SMTP address.</summary>
        Public ReadOnly Property FromAddressNOLDAP As String
            Get
                Return If(moMessage.Sender Is Nothing, "", moMessage.Sender.Email)
            End Get
        End Property

        ''' <summary>When it was received, else when it was sent; Date.MinValue where neither is set.</summary>
        Public ReadOnly Property ReceivedOrSentTime As Date
            Get
                Dim oTime As DateTimeOffset? = If(moMessage.ReceivedOn, moMessage.SentOn)
                Return If(oTime.HasValue, oTime.Value.LocalDateTime, Date.MinValue)
            End Get
        End Property

        Public ReadOnly Property Recipients As List(Of Recipient)
            Get
                If moRecipients Is Nothing Then moRecipients = moMessage.Recipients.Select(Function(r) New Recipient With {.DisplayName = r.DisplayName, .EmailNOLDAP = r.Email}).ToList()
                Return moRecipients
            End Get
        End Property

        Public ReadOnly Property BodyText As String
            Get
                Return moMessage.BodyText
            End Get
        End Property

        Public ReadOnly Property BodyRTF As String
            Get
                Return moMessage.BodyRtf
            End Get
        End Property

        Public ReadOnly Property BodyHTML As String
            Get
                Return moMessage.BodyHtml
            End Get
        End Property

        ''' <summary>The attached files; attached messages are in Messages.</summary>
        Public ReadOnly Property Attachments As List(Of Attachment)
            Get
                If moAttachments Is Nothing Then moAttachments = moMessage.Attachments.OfType(Of Storage.Attachment)().Select(Function(a) New Attachment With {.Filename = a.FileName, .Data = a.Data}).ToList()
                Return moAttachments
            End Get
        End Property

        Public ReadOnly Property Messages As List(Of Message)
            Get
                If moMessages Is Nothing Then moMessages = moMessage.Attachments.OfType(Of Storage.Message)().Select(Function(m) New Message(m)).ToList()
                Return moMessages
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            moMessage.Dispose()
        End Sub

    End Class

    Public Class Recipient
        Public Property DisplayName As String
        ''' <summary>The recipient's SMTP address.</summary>
        Public Property EmailNOLDAP As String
    End Class

    Public Class Attachment
        Public Property Filename As String
        Public Property Data As Byte()
    End Class

End Namespace
