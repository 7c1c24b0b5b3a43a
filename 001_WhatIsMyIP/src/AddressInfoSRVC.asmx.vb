Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Web.Services

''' <summary>
'''     Summary of AddressInfo
''' </summary>
<WebService(Namespace:="http://tempuri.org/WhatIsMyIP/AddressInfo")> _
Public Class AddressInfo
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' ASP.NET creates a new instance for each web method call, so any state set here lives only
    ''' for that single request.
    ''' </summary>
    Public Sub New ()
        MyBase.New ()
    
        'This call is required by the Web Services Designer.
        InitializeComponent ()

        'Add your own initialization code after the InitializeComponent() call.

    End Sub

#Region " Web Services Designer Generated Code "

    'Required by the Web Services Designer.
    Private components As System.ComponentModel.IContainer
		
	'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
	End Sub
	
    Protected Overrides Sub Dispose (disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' The container is created only by InitializeComponent, so this check skips disposal
            ' when the constructor never got that far.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Base disposal runs last, after the owned components are released, and it runs for both
        ' the disposing and finalizer paths.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Reports the caller's address, preferring the forwarded-for header over the socket peer.
    ''' </summary>
    <WebMethod()> Public Function GetAddress () As String
        Try
            ' When a proxy sets this header, it names the original client; the value is returned
            ' exactly as received, so a chain of comma-separated hops comes back whole.
            Dim remoteAddress As String = Context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            ' A missing header reads as Nothing, and VB string equality treats Nothing as equal to
            ' String.Empty, so both the absent and the blank cases fall back to the direct peer
            ' address.
            If remoteAddress = String.Empty Then
                remoteAddress = Context.Request.ServerVariables("REMOTE_ADDR")
            End If
            ' Without a proxy this is the address of the connection itself; behind a proxy that
            ' sets no header, it is the proxy's own address.
            Return remoteAddress
        Catch e As Exception
            ' Any failure while reading the request is hidden from the client, which receives an
            ' empty string rather than a SOAP fault.
            Return String.Empty
        End Try
    End Function

    Public Function GetInfo (ByRef vars As NameValueCollection) As String

    End Function

    ''' <summary>
    ''' Copies a fixed set of IIS server variables for the current request into one object, which
    ''' the web service serializes back to the caller.
    ''' </summary>
    <WebMethod()> Public Function GetHeaderVariables() As HeaderVariables
        ' A fresh instance is built on every call, so nothing carries over between requests.
        Dim HV As New HeaderVariables()

        ' Each lookup is independent; a variable the server does not supply comes back as Nothing
        ' and leaves that field empty, instead of raising an error.
        HV.ALL_HTTP = Context.Request.ServerVariables("ALL_HTTP")
        HV.ALL_RAW = Context.Request.ServerVariables("ALL_RAW")
        HV.APPL_MD_PATH = Context.Request.ServerVariables("APPL_MD_PATH")
        HV.APPL_PHYSICAL_PATH = Context.Request.ServerVariables("APPL_PHYSICAL_PATH")
        HV.AUTH_TYPE = Context.Request.ServerVariables("AUTH_TYPE")
        HV.AUTH_USER = Context.Request.ServerVariables("AUTH_USER")
        ' Copied in the same way as the other fields, so whatever the server holds for this
        ' variable goes back to the caller unchanged.
        HV.AUTH_PASSWORD = Context.Request.ServerVariables("AUTH_PASSWORD")
        HV.LOGON_USER = Context.Request.ServerVariables("LOGON_USER")
        HV.REMOTE_USER = Context.Request.ServerVariables("REMOTE_USER")
        HV.CERT_COOKIE = Context.Request.ServerVariables("CERT_COOKIE")
        HV.CERT_FLAGS = Context.Request.ServerVariables("CERT_FLAGS")
        HV.CERT_ISSUER = Context.Request.ServerVariables("CERT_ISSUER")
        HV.CERT_KEYSIZE = Context.Request.ServerVariables("CERT_KEYSIZE")
        HV.CERT_SECRETKEYSIZE = Context.Request.ServerVariables("CERT_SECRETKEYSIZE")
        HV.CERT_SERIALNUMBER = Context.Request.ServerVariables("CERT_SERIALNUMBER")
        HV.CERT_SERVER_ISSUER = Context.Request.ServerVariables("CERT_SERVER_ISSUER")
        HV.CERT_SERVER_SUBJECT = Context.Request.ServerVariables("CERT_SERVER_SUBJECT")
        HV.CERT_SUBJECT = Context.Request.ServerVariables("CERT_SUBJECT")
        HV.CONTENT_LENGTH = Context.Request.ServerVariables("CONTENT_LENGTH")
        HV.CONTENT_TYPE = Context.Request.ServerVariables("CONTENT_TYPE")
        HV.GATEWAY_INTERFACE = Context.Request.ServerVariables("GATEWAY_INTERFACE")
        HV.HTTPS = Context.Request.ServerVariables("HTTPS")
        HV.HTTPS_KEYSIZE = Context.Request.ServerVariables("HTTPS_KEYSIZE")
        HV.HTTPS_SECRETKEYSIZE = Context.Request.ServerVariables("HTTPS_SECRETKEYSIZE")
        HV.HTTPS_SERVER_ISSUER = Context.Request.ServerVariables("HTTPS_SERVER_ISSUER")
        HV.HTTPS_SERVER_SUBJECT = Context.Request.ServerVariables("HTTPS_SERVER_SUBJECT")
        HV.INSTANCE_ID = Context.Request.ServerVariables("INSTANCE_ID")
        HV.INSTANCE_META_PATH = Context.Request.ServerVariables("INSTANCE_META_PATH")
        HV.LOCAL_ADDR = Context.Request.ServerVariables("LOCAL_ADDR")
        HV.PATH_INFO = Context.Request.ServerVariables("PATH_INFO")
        HV.PATH_TRANSLATED = Context.Request.ServerVariables("PATH_TRANSLATED")
        HV.QUERY_STRING = Context.Request.ServerVariables("QUERY_STRING")
        HV.REMOTE_ADDR = Context.Request.ServerVariables("REMOTE_ADDR")
        HV.REMOTE_HOST = Context.Request.ServerVariables("REMOTE_HOST")
        HV.REMOTE_PORT = Context.Request.ServerVariables("REMOTE_PORT")
        HV.REQUEST_METHOD = Context.Request.ServerVariables("REQUEST_METHOD")
        HV.SCRIPT_NAME = Context.Request.ServerVariables("SCRIPT_NAME")
        HV.SERVER_NAME = Context.Request.ServerVariables("SERVER_NAME")
        HV.SERVER_PORT = Context.Request.ServerVariables("SERVER_PORT")
        HV.SERVER_PORT_SECURE = Context.Request.ServerVariables("SERVER_PORT_SECURE")
        HV.SERVER_PROTOCOL = Context.Request.ServerVariables("SERVER_PROTOCOL")
        HV.SERVER_SOFTWARE = Context.Request.ServerVariables("SERVER_SOFTWARE")
        HV.URL = Context.Request.ServerVariables("URL")
        HV.HTTP_CONNECTION = Context.Request.ServerVariables("HTTP_CONNECTION")
        HV.HTTP_ACCEPT = Context.Request.ServerVariables("HTTP_ACCEPT")
        HV.HTTP_ACCEPT_ENCODING = Context.Request.ServerVariables("HTTP_ACCEPT_ENCODING")
        HV.HTTP_ACCEPT_LANGUAGE = Context.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        HV.HTTP_HOST = Context.Request.ServerVariables("HTTP_HOST")
        HV.HTTP_USER_AGENT = Context.Request.ServerVariables("HTTP_USER_AGENT")

        ' Unlike GetAddress, this method has no exception handler, so any failure reaches the
        ' client as a SOAP fault.
        Return HV

    End Function

End Class
