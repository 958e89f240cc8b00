' Plain data holder for one mail message's sender, recipient, subject, received time and read and
' attachment flags.
Imports System.DirectoryServices
Public Class clsMessage

    Public Property Subject() As String
    Public Property FromName() As String
    Public Property ToMail() As String
    Public Property ReceivedTime() As DateTime
    Public Property IsRead() As Boolean
    Public Property HasAttachments() As Boolean
    ''' <summary>
    ''' Message identifier typed by the Independentsoft Exchange library.
    ''' </summary>
    Public Property ItemID As Independentsoft.Exchange.ItemId
End Class
