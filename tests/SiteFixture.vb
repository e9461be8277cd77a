Imports System.Net

''' <summary>
''' Starts the example site (example/run) on free loopback ports for the tests of its collection,
''' points the default proxy at its geo-IP stand-in, and ends it afterwards.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The site serves Port and its geo-IP proxy listens on Port + 1; FreePort checks Port + 2 as
    ''' well.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly run As Process

    Public Sub New()
        Dim example = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example"))
        ' Runs the example's run script with bash and the port, and keeps the process so Dispose
        ' can end it.
        run = Process.Start(New ProcessStartInfo("bash", "run " & Port) With {.WorkingDirectory = example, .UseShellExecute = False})
        ' Polls for up to about three minutes. Fetch returns error statuses instead of throwing,
        ' so only a failed connection lands in the Catch and waits another second.
        For i = 1 To 180
            Try
                Fetch("/js/example.js").Dispose()
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
        ' WebRequest.DefaultWebProxy is process-wide, so from here on every request without its
        ' own proxy goes to Port + 1.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", Port + 1)
    End Sub

    ''' <summary>The site's answer to path, error statuses included.</summary>
    Public Function Fetch(path As String) As HttpWebResponse
        Dim request = CType(WebRequest.Create("http://127.0.0.1:" & Port & path), HttpWebRequest)
        ' Nothing bypasses the default proxy, so site requests go straight to Port.
        request.Proxy = Nothing
        Try
            Return CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    Public Function FetchText(path As String) As String
        Using response = Fetch(path), reader As New IO.StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ' A port whose next two ports are free too.
    Private Shared Function FreePort() As Integer
        Do
            Dim listeners = New Sockets.TcpListener() {New Sockets.TcpListener(IPAddress.Loopback, 0)}
            listeners(0).Start()
            Dim port = CType(listeners(0).LocalEndpoint, IPEndPoint).Port
            Try
                ' If port + 1 or port + 2 is taken, Start throws, the empty Catch swallows it, and
                ' the loop tries a fresh port.
                listeners = {listeners(0), New Sockets.TcpListener(IPAddress.Loopback, port + 1), New Sockets.TcpListener(IPAddress.Loopback, port + 2)}
                listeners(1).Start()
                listeners(2).Start()
                Return port
            Catch ex As Sockets.SocketException
            Finally
                For Each l In listeners
                    l.Stop()
                Next
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill signals the process by its id, and the second wait holds Dispose until the process
        ' has exited.
        Process.Start("kill", run.Id.ToString()).WaitForExit()
        run.WaitForExit()
    End Sub

End Class

''' <summary>
''' Ties the collection name site to one SiteFixture, which is built before the collection's first
''' test and disposed after its last.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
