' A stand-in for the geo-IP services ip-json.rhcloud.com and www.freegeoip.net, which can't be
' reached here. It listens on 127.0.0.1 at the port given on its command line and is reached as an
' HTTP proxy: GET http://<service host>/xml/<ip> is answered from the IPv4 ranges in ranges.csv,
' under a Response root in the element names of the service asked.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Module Program

    ' Per service: its element names and, for each, the column of ranges.csv (-1: the address).
    Private ReadOnly Services As New Dictionary(Of String, KeyValuePair(Of String(), Integer())) From {
        {"ip-json.rhcloud.com", New KeyValuePair(Of String(), Integer())(
            {"q", "country_code", "country_name", "region", "region_name", "city", "postal_code", "latitude", "longitude"},
            {-1, 2, 3, 4, 5, 6, 7, 8, 9})},
        {"www.freegeoip.net", New KeyValuePair(Of String(), Integer())(
            {"IP", "CountryCode", "CountryName", "RegionCode", "RegionName", "City", "ZipCode", "TimeZone", "Latitude", "Longitude", "MetroCode"},
            {-1, 2, 3, 4, 5, 6, 7, 10, 8, 9, 11})}}

    ' An address in no range: empty texts, 0 for latitude and longitude.
    Private ReadOnly NoRange As String() = {"", "", "", "", "", "", "", "", "0", "0", "", ""}
    Private Ranges As String()()

    Sub Main(args As String())
        Ranges = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ranges.csv")).Skip(1).Select(Function(line) line.Split(","c)).ToArray()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(client))
        Loop
    End Sub

    Private Sub Answer(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine As String = reader.ReadLine()
            While reader.ReadLine() > ""
            End While
            Dim status As String = "404 Not Found", body As String = ""
            Dim url As Uri = Nothing
            If Uri.TryCreate(requestLine.Split(" "c)(1), UriKind.Absolute, url) AndAlso Services.ContainsKey(url.Host) AndAlso url.AbsolutePath.StartsWith("/xml/") Then
                Dim ip As String = url.AbsolutePath.Substring(5)
                Dim number As Long = ToNumber(ip)
                If number >= 0 Then
                    Dim row As String() = If(Ranges.FirstOrDefault(Function(r) ToNumber(r(0)) <= number AndAlso number <= ToNumber(r(1))), NoRange)
                    Dim service = Services(url.Host)
                    body = New XElement("Response", service.Key.Select(Function(name, i) New XElement(name, If(service.Value(i) < 0, ip, row(service.Value(i)))))).ToString()
                    status = "200 OK"
                End If
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ' A dotted IPv4 address as a number, or -1 for text that is no such address.
    Private Function ToNumber(ip As String) As Long
        Dim parts As String() = ip.Split("."c)
        Dim number As Long = 0, part As Byte
        If parts.Length <> 4 Then Return -1
        For Each p As String In parts
            If Not Byte.TryParse(p, Globalization.NumberStyles.None, Nothing, part) Then Return -1
            number = number * 256 + part
        Next
        Return number
    End Function

End Module
