''' <summary>
''' Stand-in for the server engine MTMSServerEngV4.dll, which this project does not ship: it
''' listens on 127.0.0.1 at the port of the settings file and counts the connections it accepts.
''' </summary>
Public Class MTMSServer
    Implements MTMSInterface.IMTMSEngine

    Public Event ServerStarted() Implements MTMSInterface.IMTMSEngine.ServerStarted
    Public Event ServerStopped() Implements MTMSInterface.IMTMSEngine.ServerStopped

    Private iPort As Integer
    Private iConnections As Integer
    Private dtStart As Date
    Private oListener As Net.Sockets.TcpListener

    ''' <summary>Reads the port attribute of the settings file's root.</summary>
    Public Sub Settings(ByVal sSettingXML As String) Implements MTMSInterface.IMTMSEngine.Settings
        Dim oXmlDoc As New Xml.XmlDocument
        oXmlDoc.Load(sSettingXML)
        iPort = CInt(oXmlDoc.DocumentElement.GetAttribute("port"))
    End Sub

    ''' <summary>False when the port cannot be listened on, taken by another program say.</summary>
    Public Function ServerStart() As Boolean Implements MTMSInterface.IMTMSEngine.ServerStart
        Try
            oListener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
            oListener.Start()
        Catch
            oListener = Nothing
            Return False
        End Try

        iConnections = 0
        dtStart = Now
        oListener.BeginAcceptTcpClient(AddressOf Accepted, oListener)
        RaiseEvent ServerStarted()
        Return True
    End Function

    Private Sub Accepted(ByVal oResult As IAsyncResult)
        Dim oFrom As Net.Sockets.TcpListener = oResult.AsyncState
        Try
            oFrom.EndAcceptTcpClient(oResult).Close()
            Threading.Interlocked.Increment(iConnections)
            oFrom.BeginAcceptTcpClient(AddressOf Accepted, oFrom)
        Catch
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub ServerStop() Implements MTMSInterface.IMTMSEngine.ServerStop
        If (oListener Is Nothing) Then Exit Sub
        oListener.Stop()
        oListener = Nothing
        RaiseEvent ServerStopped()
    End Sub

    Public Function Stats2String(ByVal oOptions As Object) As String Implements MTMSInterface.IMTMSEngine.Stats2String
        Return "Port: " & iPort & vbCrLf & "Connections: " & iConnections & vbCrLf & "Running: " & (Now - dtStart).ToString("hh\:mm\:ss")
    End Function
End Class
