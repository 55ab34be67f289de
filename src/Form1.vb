' Publishes a UPnP root device on the local network whose presentation page sends browsers
' straight on to an external web page. The Load handler builds and describes the device and
' registers a virtual directory whose page handler answers with an HTML meta-refresh. The Start
' and Stop buttons and form closing switch the device on and off. A shared started flag stops it
' from being started or stopped twice and keeps exactly one of the two buttons enabled.
Imports OpenSource.UPnP
Imports System.Text

Public Class Form1

    Private _objUPnPDevice As UPnPDevice
    ''' <summary>
    ''' Set only after StartDevice succeeds; the start, stop and close handlers all check it first.
    ''' </summary>
    Private _blnStarted As Boolean = False

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        If Not _blnStarted Then
            _objUPnPDevice.StartDevice()
            _blnStarted = True
            btnStart.Enabled = Not _blnStarted
            btnStop.Enabled = _blnStarted
        End If
        MsgBox("Open the network using window explorer to see the newly added icon. Double click it to go to the CodeProject main page.")
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        If _blnStarted Then
            _objUPnPDevice.StopDevice()
            _blnStarted = False
            btnStart.Enabled = Not _blnStarted
            btnStop.Enabled = _blnStarted
        End If
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If _blnStarted Then
            _objUPnPDevice.StopDevice()
            _blnStarted = False
        End If
        ' The flag check means StopDevice is called only on a device that was actually started.
        _objUPnPDevice = Nothing
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _objUPnPDevice = UPnPDevice.CreateRootDevice(900, 1.0, "t:\going nowhere\")
        _objUPnPDevice.HasPresentation = True
        _objUPnPDevice.StandardDeviceType = "basic"
        ' This path lies inside the "link" virtual directory registered below, so opening the
        ' presentation page reaches PageHandler.
        _objUPnPDevice.PresentationURL = "link/forward.html"

        ' Add Virtual Directory for Presentation Page (HTML Interface)
        _objUPnPDevice.AddVirtualDirectory("link", AddressOf HeaderHandler, AddressOf PageHandler)

        ' A new GUID on every load makes the network see a different device each run.
        _objUPnPDevice.UniqueDeviceName = System.Guid.NewGuid.ToString()
        _objUPnPDevice.Manufacturer = "CodeProject"
        _objUPnPDevice.ManufacturerURL = "http://www.codeproject.com"
        _objUPnPDevice.ModelName = "UPnP access to webinterface"
        _objUPnPDevice.ModelDescription = "Network based URL shortcut available to all users on the network (subnet)"
        _objUPnPDevice.ModelURL = New Uri("http://www.codeproject.com")
        _objUPnPDevice.ModelNumber = ""
        _objUPnPDevice.SerialNumber = ""
        _objUPnPDevice.ProductCode = ""

        ' This is the title text of the device
        _objUPnPDevice.FriendlyName = "New UPnP icon, please customize me!"
  
    End Sub

    ''' <summary>
    ''' Registered as the header callback for the virtual directory; it does nothing.
    ''' </summary>
    Public Shared Sub HeaderHandler(ByVal sender As UPnPDevice, ByVal msg As HTTPMessage, ByVal WebSession As HTTPSession, ByVal VirtualDir As String)
    End Sub

    ''' <summary>
    ''' Ignores the request and the directory, so every path under the virtual directory gets the
    ''' same redirect page.
    ''' </summary>
    Public Shared Sub PageHandler(ByVal sender As UPnPDevice, ByVal msg As HTTPMessage, ByVal WebSession As HTTPSession, ByVal VirtualDir As String)

        Dim _objResponseMSG As HTTPMessage
        _objResponseMSG = New HTTPMessage
        With _objResponseMSG
            .StatusCode = 200
            .StatusData = "OK"
            .AddTag("Content-Type", "text/html")
            ' A refresh delay of 0 sends the browser on at once.
            .BodyBuffer = Encoding.UTF8.GetBytes("<html><head>" + vbCrLf + _
                                        "<META HTTP-EQUIV=Refresh CONTENT=""0; URL=http://www.codeproject.com/"">" + vbCrLf + _
                                        "</head><body>" + vbCrLf + _
                                        "</body></html>")
        End With

        WebSession.Send(_objResponseMSG)

    End Sub

End Class
