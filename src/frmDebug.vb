' Hosts the engine in a dialog with Start, Stop and Stats buttons and a log box. StartServer tries
' Settings.xml first and then the newest engine file. The engine's ServerStarted and ServerStopped
' events, not StartServer itself, switch the buttons and the once-a-second statistics timer.
' Because oServer is WithEvents, setting it to Nothing on stop or failure also unhooks those
' handlers.
Partial Public Class frmDebug

    Private WithEvents oServer As MTMSInterface.IMTMSEngine
    Private WithEvents oTimerStats As New Timer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private bStart As Boolean = False
    ''' <summary>
    ''' Must be set before ShowDialog, since the Load handler reads it to start the engine at once.
    ''' </summary>
    Public WriteOnly Property Start() As Boolean
        Set(ByVal Value As Boolean)
            bStart = Value
        End Set
    End Property

    Private Sub StartServer()
        Try
            cmdStart.Enabled = False
            oServer = ResolveEngineXml(AppDomain.CurrentDomain.BaseDirectory & "Settings.xml")
            If (oServer Is Nothing) Then
                oServer = ResolveEngineFile()
                If (oServer Is Nothing) Then
                    cmdStart.Enabled = True
                    Exit Sub
                End If
            End If

            oServer.Settings(AppDomain.CurrentDomain.BaseDirectory & "Settings.xml")
            ' When ServerStart returns False, the engine is discarded and Start is re-enabled, as
            ' every failure path here does.
            If (Not oServer.ServerStart()) Then
                oServer = Nothing
                cmdStart.Enabled = True
            End If
        Catch
            oServer = Nothing
            cmdStart.Enabled = True
        End Try
    End Sub

    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click
        Call StartServer()
    End Sub

    Private Sub oServer_ServerStarted() Handles oServer.ServerStarted
        cmdStart.Enabled = False
        cmdStop.Enabled = True
        oTimerStats.Interval = 1000
        oTimerStats.Start()
    End Sub

    Private Sub oServer_ServerStopped() Handles oServer.ServerStopped
        oTimerStats.Stop()
        ' The Nothing checks in the stats handlers and the Closing handler rely on the engine
        ' being cleared here.
        oServer = Nothing
        cmdStart.Enabled = True
        cmdStop.Enabled = False
    End Sub

    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        oServer.ServerStop()
    End Sub

    Private Sub frmDebug_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cmdStats.Text = Main.Language.Translate("frmDebug.cmdStats.Text", "Stats")
        cmdStop.Text = Main.Language.Translate("frmDebug.cmdStop.Text", "Stop")
        cmdStart.Text = Main.Language.Translate("frmDebug.cmdStart.Text", "Start")
        Text = Main.Language.Translate("frmDebug.Text", "MTMS Server")

        If (bStart) Then Call StartServer()
    End Sub

    ''' <summary>
    ''' Stops a running engine when the dialog closes; ShowDialog in Main then returns and Main
    ''' ends.
    ''' </summary>
    Private Sub frmDebug_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If (oServer Is Nothing) Then Exit Sub
        oServer.ServerStop()
    End Sub

    Private Sub cmdStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStats.Click
        If (oServer Is Nothing) Then Exit Sub
        txtLog.Text = oServer.Stats2String(Nothing)
    End Sub

    Private Sub oTimerStats_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oTimerStats.Tick
        If (oServer Is Nothing) Then Exit Sub
        txtLog.Text = oServer.Stats2String(Nothing)
    End Sub
End Class
