' The program's jobs, driven through Form1's own buttons and window and checked on the loopback network.
Public Class Form1Tests
    ''' <summary>
    ''' The SSDP multicast address and port, the same group the device joins, so searches and
    ''' announcements meet on it.
    ''' </summary>
    Private Shared ReadOnly Group As New IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900)

    ''' <summary>
    ''' Looks the button up by name among the form's top-level controls only, so a button nested
    ''' inside a panel would give Nothing here.
    ''' </summary>
    Private Shared Function Button(ByVal form As Form, ByVal name As String) As Button
        Return DirectCast(form.Controls(name), Button)
    End Function

    ' Clicks Start; a timer closes the message box that Start shows.
    Private Shared Sub ClickStart(ByVal form As Form1)
        Using timer As New Timer With {.Interval = 300}
            ' The Tick runs on the UI thread while PerformClick is still blocked inside the Start
            ' handler, closing every open form except the one under test.
            AddHandler timer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(open) open IsNot form).ToList().ForEach(Sub(box) box.Close())
            timer.Start()
            Button(form, "btnStart").PerformClick()
        End Using
    End Sub

    Private Shared Function Started() As Form1
        Dim form As New Form1
        form.Show()
        ClickStart(form)
        Return form
    End Function

    ' Runs the check on a started Form1, then closes the window.
    Private Shared Sub WhileStarted(ByVal check As Action(Of Form1))
        Dim form = Started()
        Try
            check(form)
        Finally
            form.Close()
        End Try
    End Sub

    ' Sends an M-SEARCH for ssdp:all through the loopback interface; returns the LOCATION answered, or Nothing.
    Private Shared Function Search() As String
        ' Binding to loopback port 0 lets the system pick a free port, and replies to the search
        ' come back to that port.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' Sending through the loopback interface keeps the search on this machine, where a
            ' device that answers loopback senders will see it.
            udp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes())
            ' After a second of silence, Receive throws a SocketException, which turns into
            ' Nothing; a reply without LOCATION gives an empty string instead.
            udp.Client.ReceiveTimeout = 1000
            Dim bytes = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: 1" & vbCrLf & "ST: ssdp:all" & vbCrLf & vbCrLf)
            udp.Send(bytes, bytes.Length, Group)
            Try
                ' Only the first reply is read; an ssdp:all search can draw several replies, one
                ' for each target, and each carries the same LOCATION.
                Return Regex.Match(Encoding.ASCII.GetString(udp.Receive(Nothing)), "LOCATION: (\S+)").Groups(1).Value
            Catch ex As SocketException
                Return Nothing
            End Try
        End Using
    End Function

    ' Runs the action; returns what the SSDP group on the loopback interface heard meanwhile.
    Private Shared Function Heard(ByVal action As Action) As String
        Using udp As New UdpClient()
            ' ReuseAddress lets this socket share port 1900 with a device socket that is already
            ' bound there, and joining before the action starts catches announcements sent during
            ' it.
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            udp.Client.Bind(New IPEndPoint(IPAddress.Any, Group.Port))
            udp.JoinMulticastGroup(Group.Address, IPAddress.Loopback)
            udp.Client.ReceiveTimeout = 1000
            action()
            Dim text = ""
            Try
                ' Gathers every datagram until a full second passes with nothing heard, so the
                ' text can hold several NOTIFY messages joined together.
                Do
                    text &= Encoding.ASCII.GetString(udp.Receive(Nothing))
                Loop
            Catch ex As SocketException
                Return text
            End Try
        End Using
    End Function

    ' Returns the status, content type and body of a GET.
    Private Shared Function Fetch(ByVal url As Uri) As String
        Dim request = WebRequest.Create(url)
        ' With no proxy, the request goes straight to 127.0.0.1.
        request.Proxy = Nothing
        Using response = DirectCast(request.GetResponse(), HttpWebResponse), reader As New StreamReader(response.GetResponseStream())
            ' The status code enum joins as its number, which gives text such as "200 text/xml;
            ' charset=..." followed by a line feed and the body.
            Return response.StatusCode & " " & response.ContentType & vbLf & reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub LaunchShowsFormWithOnlyStartEnabled()
        Using form As New Form1
            Dim loaded = False
            ' The handler is attached before Show because Show raises Load the first time the form
            ' is shown.
            AddHandler form.Load, Sub() loaded = True
            form.Show()
            Assert.True(loaded)
            Assert.True(Button(form, "btnStart").Enabled)
            Assert.False(Button(form, "btnStop").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StartAnnouncesDeviceAndItsDescription()
        WhileStarted(
            Sub(form)
                Assert.False(Button(form, "btnStart").Enabled)
                Assert.True(Button(form, "btnStop").Enabled)
                ' If no device answers, Search returns Nothing and New Uri throws, which fails the
                ' test.
                Dim description = Fetch(New Uri(Search()))
                Assert.StartsWith("200 text/xml", description)
                Assert.Contains("<friendlyName>New UPnP icon, please customize me!</friendlyName>", description)
                Assert.Contains("<presentationURL>link/forward.html</presentationURL>", description)
            End Sub)
    End Sub

    <Fact>
    Public Sub PresentationPageRedirectsToSite()
        WhileStarted(
            Sub(form)
                Dim location As New Uri(Search())
                Dim presentation = Regex.Match(Fetch(location), "<presentationURL>(.*)</presentationURL>").Groups(1).Value
                Dim page = Fetch(New Uri(location, presentation))
                Assert.StartsWith("200 text/html" & vbLf, page)
                Assert.Contains("<META HTTP-EQUIV=Refresh CONTENT=""0; URL=http://www.codeproject.com/"">", page)
            End Sub)
    End Sub

    <Fact>
    Public Sub StopWithdrawsDeviceAndStartAnnouncesAgain()
        WhileStarted(
            Sub(form)
                Dim location As New Uri(Search())
                ' Stop is clicked inside Heard so that the byebye sent during the click is caught.
                Assert.Contains("NTS: ssdp:byebye", Heard(AddressOf Button(form, "btnStop").PerformClick))
                Assert.True(Button(form, "btnStart").Enabled)
                Assert.False(Button(form, "btnStop").Enabled)
                Assert.Null(Search())
                ' Once the listener has stopped, the connection is refused, and GetResponse throws
                ' a WebException.
                Assert.Throws(Of WebException)(Function() Fetch(location))
                Assert.Contains("NTS: ssdp:alive", Heard(Sub() ClickStart(form)))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingWindowWithdrawsDevice()
        ' This test does not use WhileStarted, because closing the window is the action under test
        ' and happens inside Heard.
        Dim form = Started()
        Assert.Contains("NTS: ssdp:byebye", Heard(AddressOf form.Close))
        Assert.Null(Search())
    End Sub
End Class
