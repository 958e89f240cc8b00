' Stand-in for Independentsoft.Exchange.Autodiscover (not available here): autodiscover of the
' Exchange stand-in answers for a mailbox with the EWS address of the server that was asked.
Imports System.Net

Namespace Independentsoft.Exchange.Autodiscover

    Public Class AutodiscoverException
        Inherits Exception

        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class User
        Public Property DisplayName As String
        Public Property DeploymentId As String
        Public Property LegacyDN As String
    End Class

    Public Class ExchangeProtocol
        Public Property Server As String
        Public Property ServerDN As String
        Public Property ServerVersion As String
        Public Property ActiveDirectory As String
        Public Property AuthenticationPackage As String
        Public Property MailboxDatabaseLegacyDN As String
        Public Property AvailabilityServiceUrl As String
        Public Property ExchangeWebServiceUrl As String
        Public Property OfflineAddressBookUrl As String
        Public Property OutOfOfficeUrl As String
        Public Property UnifiedMessagingServiceUrl As String
    End Class

    Public Class OutlookWebAccessUrl
        Public Property Url As String
        Public Property AuthenticationMethods As IList(Of String) = New List(Of String)
    End Class

    Public Class WebAccess
        Public Property OutlookWebAccessUrls As IList(Of OutlookWebAccessUrl) = New List(Of OutlookWebAccessUrl)
    End Class

    Public Class WebProtocol
        Public Property InternalAccess As WebAccess
        Public Property ExternalAccess As WebAccess
    End Class

    Public Class Account
        Public Property ExchangeProtocol As ExchangeProtocol
        Public Property WebProtocol As WebProtocol
    End Class

    Public Class OutlookProvider
        Public Property User As User
        Public Property Account As Account
    End Class

    Public Class AutodiscoverService
        Private ReadOnly _url As String

        Public Sub New(ByVal url As String, ByVal credential As ICredentials)
            _url = url
        End Sub

        ''' <summary>The EWS service of the asked server (no web access, no user details).</summary>
        Public Function AutodiscoverOutlookProvider(ByVal emailAddress As String) As OutlookProvider
            If String.IsNullOrEmpty(emailAddress) OrElse Not emailAddress.Contains("@") Then Throw New AutodiscoverException("The e-mail address is not valid: " & emailAddress)
            ' Builds the answer from the service URL alone, adding the fixed path
            ' /EWS/Exchange.asmx, and sends no request, so the constructor's credential is never
            ' used; the library instead asks the autodiscover server for the mailbox's settings.
            Dim server As New Uri(_url)
            Dim ews As String = server.GetLeftPart(UriPartial.Authority) & "/EWS/Exchange.asmx"
            Dim protocol As New ExchangeProtocol With {.Server = server.Host, .ExchangeWebServiceUrl = ews, .AvailabilityServiceUrl = ews, .OutOfOfficeUrl = ews}
            Return New OutlookProvider With {.Account = New Account With {.ExchangeProtocol = protocol}}
        End Function
    End Class

End Namespace
