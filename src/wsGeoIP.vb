' Looks up geolocation data for an IP address from web services that answer in XML, with one
' nested class per service, each with its own GeoIpInfo and a Shared GetGeoIpInfo. The first two
' read with HTTP.ReadFromURL under a timeout and map the answer through Data.XMLtoGeneric, using
' the Response root and the XmlElement names. The third loads with XDocument and copies elements
' by hand. Read and parse failures in the first two, and mapping failures in the third, return an
' empty GeoIpInfo instead of throwing.
Imports System.Net
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Linq

Public Class wsGeoIP
    ''' <summary>
    ''' http://ip-json.rhcloud.com/xml/
    ''' </summary>
    Public Class RHCloud___DO_NOT_USE_IT
        ''' <summary>
        ''' The XmlElement names map the service's element names onto these properties.
        ''' HttpRequestStatusCode is filled in by GetGeoIpInfo with the read's status.
        ''' </summary>
        Public Class GeoIpInfo
            Public Property HttpRequestStatusCode As HttpStatusCode

            <XmlElement("q")> Public Property IP As String
            <XmlElement("country_code")> Public Property CountryCode As String
            <XmlElement("country_name")> Public Property CountryName As String
            <XmlElement("region")> Public Property RegionCode As String
            <XmlElement("region_name")> Public Property RegionName As String
            <XmlElement("city")> Public Property City As String
            <XmlElement("postal_code")> Public Property ZipCode As String
            ''' <summary>
            ''' Doubles default to 0, so a missing coordinate cannot be told from a real 0.
            ''' </summary>
            <XmlElement("latitude")> Public Property Latitude As Double
            <XmlElement("longitude")> Public Property Longitude As Double
        End Class


        Public Shared Function GetGeoIpInfo(ipAddress As String, timeout As Integer) As GeoIpInfo
            Dim result As New GeoIpInfo()
            Dim serviceUrl As String = "http://ip-json.rhcloud.com/xml/" & ipAddress
            ' The read sets it. The Catch copies only an error status, so when the read throws
            ' before setting it, or the answer does not parse, the result's status stays 0.
            Dim statuscode As HttpStatusCode = HttpStatusCode.OK
            Dim xmlContent As String = ""
            Try
                xmlContent = HTTP.ReadFromURL(statuscode, serviceUrl, timeout)
                If statuscode = HttpStatusCode.OK Then
                    Dim parseError As Exception = Nothing
                    ' parseError is not examined. If XMLtoGeneric returns Nothing, the line after
                    ' End If throws and the Catch returns an empty result.
                    result = Data.XMLtoGeneric(Of GeoIpInfo)(xmlContent, "Response", parseError)
                End If
                result.HttpRequestStatusCode = statuscode
            Catch ex As Exception
                result = New GeoIpInfo()
                If statuscode <> HttpStatusCode.OK Then result.HttpRequestStatusCode = statuscode
            End Try
            Return result
        End Function


    End Class

    Public Class FreeGeoIP
        Public Class GeoIpInfo
            Public Property HttpRequestStatusCode As HttpStatusCode

            <XmlElement("IP")> Public Property IP As String
            <XmlElement("CountryCode")> Public Property CountryCode As String
            <XmlElement("CountryName")> Public Property CountryName As String
            <XmlElement("RegionCode")> Public Property RegionCode As String
            <XmlElement("RegionName")> Public Property RegionName As String
            <XmlElement("City")> Public Property City As String
            <XmlElement("ZipCode")> Public Property ZipCode As String
            <XmlElement("Latitude")> Public Property Latitude As Double
            <XmlElement("Longitude")> Public Property Longitude As Double
        End Class


        ''' <summary>
        ''' With OK and a parsed body, the filled object is returned marked OK. Any other status
        ''' gives empty fields that carry that status. An exception gives empty fields, with status
        ''' 0 unless a non-OK status was recorded before the throw.
        ''' </summary>
        Public Shared Function GetGeoIpInfo(ipAddress As String, timeout As Integer) As GeoIpInfo
            Dim result As New GeoIpInfo()
            Dim serviceUrl As String = "http://www.freegeoip.net/xml/" & ipAddress
            Dim statuscode As HttpStatusCode = HttpStatusCode.OK
            Dim xmlContent As String = ""
            Try
                xmlContent = HTTP.ReadFromURL(statuscode, serviceUrl, timeout)
                If statuscode = HttpStatusCode.OK Then
                    Dim parseError As Exception = Nothing
                    result = Data.XMLtoGeneric(Of GeoIpInfo)(xmlContent, "Response", parseError)
                End If
                ' Runs after both branches of the If, so a non-OK answer still reports its status
                ' on the empty result.
                result.HttpRequestStatusCode = statuscode
            Catch ex As Exception
                result = New GeoIpInfo()
                If statuscode <> HttpStatusCode.OK Then result.HttpRequestStatusCode = statuscode
            End Try
            Return result
        End Function


    End Class

    ''' <summary>
    ''' Takes no timeout, and its Load sits outside the Try, so network or malformed-XML errors
    ''' reach the caller.
    ''' </summary>
    Public Class FreeGeoIP___DO_NOT_USE_IT

        Public Class GeoIpInfo
            Public Property HttpRequestStatusCode As HttpStatusCode

            Public Property IP As String
            Public Property CountryCode As String
            Public Property CountryName As String
            Public Property RegionCode As String
            Public Property RegionName As String
            Public Property City As String
            Public Property ZipCode As String
            Public Property TimeZone As String
            Public Property Latitude As Double
            Public Property Longitude As Double
            Public Property MetroCode As String
        End Class


        Public Shared Function GetGeoIpInfo(ipAddress As String) As GeoIpInfo
            Dim serviceUrl As String = "http://www.freegeoip.net/xml/" & ipAddress
            Dim xmlResponses As XDocument = XDocument.Load(serviceUrl)

            Try
                ' Matches only a root named Response. Otherwise item is Nothing, the next read
                ' throws and the Catch returns an empty result.
                Dim item As XElement = xmlResponses.Elements("Response").FirstOrDefault()
                Dim result As New GeoIpInfo()
                ' Value on an element sequence is the first match's value, or Nothing when none
                ' exists, so a missing field stays Nothing.
                result.IP = item.Elements("IP").Value
                result.CountryCode = item.Elements("CountryCode").Value
                result.CountryName = item.Elements("CountryName").Value
                result.RegionCode = item.Elements("RegionCode").Value
                result.RegionName = item.Elements("RegionName").Value
                result.City = item.Elements("City").Value
                result.ZipCode = item.Elements("ZipCode").Value
                result.TimeZone = item.Elements("TimeZone").Value
                result.Latitude = Common.StringToDouble(item.Elements("Latitude").Value)
                result.Longitude = Common.StringToDouble(item.Elements("Longitude").Value)
                result.MetroCode = item.Elements("MetroCode").Value

                Return result
            Catch
                ' HttpRequestStatusCode stays 0 here, because this class never sets it.
                Return New GeoIpInfo()
            End Try
        End Function


    End Class
End Class
