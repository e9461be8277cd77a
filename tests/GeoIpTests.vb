Imports System.Net

''' <summary>
''' The geo-IP lookups, answered by the stand-in that the example site starts.
''' </summary>
<Collection("site")>
Public Class GeoIpTests

    ''' <summary>
    ''' Takes the fixture only so that xunit starts the site and sets the default proxy before these
    ''' tests run.
    ''' </summary>
    Public Sub New(site As SiteFixture)
    End Sub

    <Fact>
    Public Sub RHCloudReadsTheRow()
        Dim info = wsGeoIP.RHCloud___DO_NOT_USE_IT.GetGeoIpInfo("203.0.113.200", 5000)
        Assert.Equal(HttpStatusCode.OK, info.HttpRequestStatusCode)
        ' One array comparison checks seven fields in order.
        Assert.Equal({"203.0.113.200", "AU", "Australia", "NSW", "New South Wales", "Sydney", "2000"}, {info.IP, info.CountryCode, info.CountryName, info.RegionCode, info.RegionName, info.City, info.ZipCode})
        Assert.Equal(-33.8688, info.Latitude)
    End Sub

    <Fact>
    Public Sub FreeGeoIPReadsTheRowOrReportsTheFailure()
        Dim info = wsGeoIP.FreeGeoIP.GetGeoIpInfo("192.0.2.9", 5000)
        ' ToString gives the status name, so the status fits in the string array.
        Assert.Equal({"OK", "192.0.2.9", "IT", "Milan", "20121"}, {info.HttpRequestStatusCode.ToString(), info.IP, info.CountryCode, info.City, info.ZipCode})
        Assert.Equal(9.19, info.Longitude)
        ' A text that is not an address is answered with 404; the lookup reports that status and
        ' leaves the fields Nothing.
        Dim bad = wsGeoIP.FreeGeoIP.GetGeoIpInfo("no-address", 5000)
        Assert.Equal(HttpStatusCode.NotFound, bad.HttpRequestStatusCode)
        Assert.Null(bad.IP)
        Assert.Null(bad.City)
        Dim proxy = WebRequest.DefaultWebProxy
        ' The proxy on loopback port 1 gives no HTTP response, so the status stays 0.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", 1)
        Try
            Assert.Equal(0, CInt(wsGeoIP.FreeGeoIP.GetGeoIpInfo("192.0.2.9", 5000).HttpRequestStatusCode))
        Finally
            ' The default proxy is process-wide, and restoring it keeps the collection's other
            ' tests on the site's proxy.
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub FreeGeoIPWithXDocumentReadsAllFieldsAndLetsErrorsThrough()
        Dim info = wsGeoIP.FreeGeoIP___DO_NOT_USE_IT.GetGeoIpInfo("198.51.100.7")
        Assert.Equal({"US", "CA", "America/Los_Angeles", "807"}, {info.CountryCode, info.RegionCode, info.TimeZone, info.MetroCode})
        Assert.Equal(37.7749, info.Latitude)
        Assert.Equal("", wsGeoIP.FreeGeoIP___DO_NOT_USE_IT.GetGeoIpInfo("10.0.0.1").City)
        ' Unlike FreeGeoIP, this lookup lets the WebException from the 404 reach the caller.
        Assert.Throws(Of WebException)(Function() wsGeoIP.FreeGeoIP___DO_NOT_USE_IT.GetGeoIpInfo("no-address"))
    End Sub

End Class
