' Stand-in for the OpenSource.UPnP device stack, which no package registry serves: only the members
' that Form1 calls, doing their work on this machine's loopback alone. SSDP goes to 239.255.255.250:1900
' through the interface 127.0.0.1 and HTTP listens on 127.0.0.1 at a free port.
Public Delegate Sub VirtualDirectoryHandler(ByVal sender As UPnPDevice, ByVal msg As HTTPMessage, ByVal WebSession As HTTPSession, ByVal VirtualDir As String)

Public Class UPnPDevice
    Private Shared ReadOnly Group As New IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900)
    Private ReadOnly _expiration As Integer
    Private ReadOnly _version As Double
    Private ReadOnly _directories As New Dictionary(Of String, VirtualDirectoryHandler())
    Private _http As TcpListener
    Private _ssdp As UdpClient
    Private _location As String

    Public Property FriendlyName As String
    Public Property Manufacturer As String
    Public Property ManufacturerURL As String
    Public Property ModelName As String
    Public Property ModelDescription As String
    Public Property ModelURL As Uri
    Public Property ModelNumber As String
    Public Property SerialNumber As String
    Public Property ProductCode As String
    Public Property UniqueDeviceName As String
    Public Property StandardDeviceType As String
    Public Property HasPresentation As Boolean
    Public Property PresentationURL As String

    Private Sub New(ByVal expiration As Integer, ByVal version As Double)
        _expiration = expiration
        _version = version
    End Sub

    ' The root folder would hold files to serve; this stand-in serves none.
    Public Shared Function CreateRootDevice(ByVal expiration As Integer, ByVal version As Double, ByVal rootDirectory As String) As UPnPDevice
        Return New UPnPDevice(expiration, version)
    End Function

    Public Sub AddVirtualDirectory(ByVal name As String, ByVal headerHandler As VirtualDirectoryHandler, ByVal pageHandler As VirtualDirectoryHandler)
        _directories(name) = {headerHandler, pageHandler}
    End Sub

    Public Sub StartDevice()
        Dim http As New TcpListener(IPAddress.Loopback, 0), ssdp As New UdpClient()
        http.Start()
        _location = "http://127.0.0.1:" & DirectCast(http.LocalEndpoint, IPEndPoint).Port & "/"
        ssdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        ssdp.Client.Bind(New IPEndPoint(IPAddress.Any, Group.Port))
        ssdp.JoinMulticastGroup(Group.Address, IPAddress.Loopback)
        ssdp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes())
        _http = http
        _ssdp = ssdp
        ' Sends ssdp:alive only once, at start, and nothing in this stub sends it again. A UPnP
        ' device is expected to renew its announcements before the CACHE-CONTROL max-age runs out,
        ' so a control point may forget this device after _expiration seconds even while it is
        ' still answering.
        Notify("ssdp:alive")
        Repeat(Sub()
                   Dim client = http.AcceptTcpClient()
                   ThreadPool.QueueUserWorkItem(Sub(state) Respond(client))
               End Sub)
        Repeat(Sub() Answer(ssdp))
    End Sub

    Public Sub StopDevice()
        Notify("ssdp:byebye")
        _ssdp.Close()
        _http.Stop()
    End Sub

    Private Function Targets() As String()
        Return {"upnp:rootdevice", "uuid:" & UniqueDeviceName, DeviceType()}
    End Function

    Private Function DeviceType() As String
        Return "urn:schemas-upnp-org:device:" & StandardDeviceType & ":" & Int(_version)
    End Function

    Private Function Message(ByVal firstLine As String, ByVal headers As String, ByVal target As String) As Byte()
        Dim usn = If(target.StartsWith("uuid:"), target, "uuid:" & UniqueDeviceName & "::" & target)
        Return Encoding.ASCII.GetBytes(String.Join(vbCrLf, firstLine, headers, "USN: " & usn, "LOCATION: " & _location, "CACHE-CONTROL: max-age=" & _expiration, "", ""))
    End Function

    Private Sub Notify(ByVal kind As String)
        For Each target In Targets()
            Dim bytes = Message("NOTIFY * HTTP/1.1", "HOST: 239.255.255.250:1900" & vbCrLf & "NT: " & target & vbCrLf & "NTS: " & kind, target)
            _ssdp.Send(bytes, bytes.Length, Group)
        Next
    End Sub

    ' Runs a listener's work over and over on a pool thread, until StopDevice closes its socket.
    Private Shared Sub Repeat(ByVal work As Action)
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                Try
                    Do
                        work()
                    Loop
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
            End Sub)
    End Sub

    ' Answers an M-SEARCH from this machine only, so that nothing is sent beyond its loopback.
    Private Sub Answer(ByVal ssdp As UdpClient)
        Dim sender As IPEndPoint = Nothing
        Dim request = Encoding.ASCII.GetString(ssdp.Receive(sender))
        Dim wanted = Regex.Match(request, "^ST:\s*(.*?)\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Groups(1).Value
        If request.StartsWith("M-SEARCH") AndAlso IPAddress.IsLoopback(sender.Address) Then
            For Each target In Targets()
                If wanted = "ssdp:all" OrElse wanted = target Then
                    Dim bytes = Message("HTTP/1.1 200 OK", "EXT:" & vbCrLf & "ST: " & target, target)
                    ssdp.Send(bytes, bytes.Length, sender)
                End If
            Next
        End If
    End Sub

    Private Sub Respond(ByVal client As TcpClient)
        Using client
            Try
                Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                Dim words = If(reader.ReadLine(), "").Split(" "c)
                Dim request As New HTTPMessage
                Dim line = reader.ReadLine()
                Do While line <> ""
                    Dim tag = line.Split(New Char() {":"c}, 2)
                    If tag.Length = 2 Then request.AddTag(tag(0), tag(1).Trim())
                    line = reader.ReadLine()
                Loop
                If words.Length < 2 Then Return
                Dim session As New HTTPSession(client.GetStream())
                Dim name = words(1).TrimStart("/"c).Split("/"c, "?"c)(0)
                Dim handlers As VirtualDirectoryHandler() = Nothing
                Dim answer As New HTTPMessage With {.StatusCode = 404, .StatusData = "Not Found"}
                If words(1) = "/" Then
                    answer = New HTTPMessage With {.StatusCode = 200, .StatusData = "OK", .BodyBuffer = Description()}
                    answer.AddTag("Content-Type", "text/xml; charset=""utf-8""")
                ElseIf _directories.TryGetValue(name, handlers) Then
                    handlers(0)(Me, request, session, name)
                    handlers(1)(Me, request, session, name)
                    Return
                End If
                session.Send(answer)
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    Private Function Description() As Byte()
        Dim root = <root>
                       <specVersion><major>1</major><minor>0</minor></specVersion>
                       <device>
                           <deviceType><%= DeviceType() %></deviceType>
                           <friendlyName><%= FriendlyName %></friendlyName>
                           <manufacturer><%= Manufacturer %></manufacturer>
                           <manufacturerURL><%= ManufacturerURL %></manufacturerURL>
                           <modelDescription><%= ModelDescription %></modelDescription>
                           <modelName><%= ModelName %></modelName>
                           <modelNumber><%= ModelNumber %></modelNumber>
                           <modelURL><%= ModelURL %></modelURL>
                           <serialNumber><%= SerialNumber %></serialNumber>
                           <UDN>uuid:<%= UniqueDeviceName %></UDN>
                           <UPC><%= ProductCode %></UPC>
                           <%= If(HasPresentation, <presentationURL><%= PresentationURL %></presentationURL>, Nothing) %>
                       </device>
                   </root>
        Return Encoding.UTF8.GetBytes(root.ToString())
    End Function
End Class
