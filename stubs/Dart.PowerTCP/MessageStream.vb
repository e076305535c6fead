' Stand-in for the commercial PowerTCP SecureMail component (Dart.PowerTCP.SecureMail), which
' can't be had here: only the members that AutoSender calls, handing the real work to MimeKit.

Public Enum ContentEncoding
    SevenBit
End Enum

Public Class MailAddress
    Public Property Address As String
    Public Property Friendly As String

    Public Sub New(ByVal address As String)
        Me.Address = address
    End Sub

    Friend Function ToMailbox(ByVal charset As Encoding) As MailboxAddress
        Return New MailboxAddress(charset, If(Friendly, ""), Address)
    End Function
End Class

Public Class MailAddresses
    Inherits List(Of MailAddress)
End Class

''' <summary>One part of a multipart message.</summary>
Public Class MessagePartStream
    Inherits MemoryStream
    Public Property Charset As String = "iso-2022-jp"
    Public Property ContentEncoding As ContentEncoding
    Public Property ContentType As String = "text/plain"
    Public Property Text As String = ""

    Friend Function ToPart() As TextPart
        Dim part As New TextPart(ContentType.Substring(ContentType.IndexOf("/"c) + 1))
        part.SetText(Encoding.GetEncoding(Charset), Text)
        part.ContentTransferEncoding = MimeKit.ContentEncoding.SevenBit
        Return part
    End Function
End Class

Public Class MessageParts
    Public ReadOnly Property Simple As New List(Of MessagePartStream)
End Class

''' <summary>A mail message; Store writes it as an .eml file.</summary>
Public Class MessageStream
    Inherits MemoryStream
    Public ReadOnly Property [To] As New MailAddresses
    Public ReadOnly Property CC As New MailAddresses
    Public ReadOnly Property BCC As New MailAddresses
    Public ReadOnly Property Parts As New MessageParts
    Public ReadOnly Property Attachments As New List(Of MessagePartStream)
    Public ReadOnly Property Header As New List(Of String)
    Public Property From As MailAddress
    Public Property Subject As String = ""
    Public Property Text As String = ""
    Public Property ContentType As String = "text/plain"
    Private Built As MimeMessage

    ''' <summary>Built once, so that Store writes the very message that was sent.</summary>
    Friend Function ToMimeMessage() As MimeMessage
        If Built IsNot Nothing Then Return Built
        Dim charset As Encoding = Encoding.GetEncoding("iso-2022-jp")
        Dim message As New MimeMessage()
        message.From.Add(From.ToMailbox(charset))
        For Each address As MailAddress In [To]
            message.To.Add(address.ToMailbox(charset))
        Next
        For Each address As MailAddress In CC
            message.Cc.Add(address.ToMailbox(charset))
        Next
        For Each address As MailAddress In BCC
            message.Bcc.Add(address.ToMailbox(charset))
        Next
        message.Headers.Replace(HeaderId.Subject, charset, Subject)
        For Each line As String In Header
            Dim colon As Integer = line.IndexOf(":"c)
            message.Headers.Add(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
        Next
        If ContentType = "multipart/alternative" Then
            Dim alternative As New MultipartAlternative()
            For Each part As MessagePartStream In Parts.Simple
                alternative.Add(part.ToPart())
            Next
            message.Body = alternative
        Else
            message.Body = New MessagePartStream With {.Text = Text}.ToPart()
        End If
        Built = message
        Return message
    End Function

    Public Sub Store(ByVal stream As Stream)
        ToMimeMessage().WriteTo(stream)
    End Sub
End Class
