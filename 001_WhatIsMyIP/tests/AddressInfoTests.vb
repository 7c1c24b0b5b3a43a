Imports System.Net
Imports System.Xml
Imports Xunit

''' <summary>
''' IClassFixture makes xUnit build one ServiceHost before this class's first test and dispose it
''' after the last, so every test posts to the same running service at ServiceHost.Url.
''' </summary>
Public Class AddressInfoTests
    Implements IClassFixture(Of ServiceHost)

    ' Calls an operation as a SOAP 1.1 client does, with the given extra request headers, and
    ' returns the response body.
    Private Shared Function CallSoap(operation As String, ParamArray headers As String()) As XmlDocument
        Using client As New WebClient()
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            ' The quoted SOAPAction is the service namespace plus the operation name, and it must
            ' agree with the element that the body below names.
            client.Headers("SOAPAction") = """http://tempuri.org/WhatIsMyIP/AddressInfo/" & operation & """"
            For i As Integer = 0 To headers.Length - 1 Step 2
                client.Headers(headers(i)) = headers(i + 1)
            Next
            Dim response As New XmlDocument()
            ' A non-success reply, such as a SOAP fault, makes UploadString throw a WebException,
            ' and that fails the calling test.
            response.LoadXml(client.UploadString(ServiceHost.Url,
                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                "<" & operation & " xmlns=""http://tempuri.org/WhatIsMyIP/AddressInfo"" /></soap:Body></soap:Envelope>"))
            Return response
        End Using
    End Function

    Private Shared Function Result(response As XmlDocument, name As String) As String
        ' The reply's elements sit in a default namespace, so a bare name such as
        ' "GetAddressResult" matches. When no element matches, item 0 is Nothing and reading
        ' InnerText throws.
        Return response.GetElementsByTagName(name)(0).InnerText
    End Function

    <Fact>
    Public Sub GetAddressGivesTheRemoteAddressWithoutAForwardedHeader()
        ' The test client connects over loopback, so the address the service sees is 127.0.0.1.
        Assert.Equal("127.0.0.1", Result(CallSoap("GetAddress"), "GetAddressResult"))
    End Sub

    <Fact>
    Public Sub GetAddressGivesTheForwardedAddressWhenTheRequestCarriesOne()
        Assert.Equal("203.0.113.7", Result(CallSoap("GetAddress", "X-Forwarded-For", "203.0.113.7"), "GetAddressResult"))
    End Sub

    <Fact>
    Public Sub GetHeaderVariablesCarriesBackTheRequestsVariables()
        Dim response As XmlDocument = CallSoap("GetHeaderVariables", "User-Agent", "address-test/1.0")
        Assert.Equal("address-test/1.0", Result(response, "HTTP_USER_AGENT"))
        Assert.Equal("127.0.0.1", Result(response, "REMOTE_ADDR"))
        Assert.Equal("POST", Result(response, "REQUEST_METHOD"))
        ' ALL_RAW holds the raw request header lines as "Name: value", so a substring check is
        ' enough here.
        Assert.Contains("User-Agent: address-test/1.0", Result(response, "ALL_RAW"))
    End Sub

    <Fact>
    Public Sub ServicePageAndWsdlListBothOperations()
        Using client As New WebClient()
            ' The same three checks run on both the service's help page and its WSDL.
            For Each page As String In {client.DownloadString(ServiceHost.Url), client.DownloadString(ServiceHost.Url & "?WSDL")}
                Assert.Contains("GetAddress", page)
                Assert.Contains("GetHeaderVariables", page)
                Assert.DoesNotContain("GetInfo", page)
            Next
        End Using
    End Sub
End Class
