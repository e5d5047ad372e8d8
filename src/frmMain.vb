' Backs the tray-icon mode: a hidden form owns a NotifyIcon whose context menu starts, stops and
' exits the server, and whose icon shows the state. The Stop icon means idle, the Empty icon means
' a start attempt is in progress, and the Start icon means a running engine. StartServer and
' StopServer take handler parameters so the menu can call them and Main can call them with
' Nothing. The engine's events, not StartServer, enable Stop and show the running icon.
Partial Public Class frmMain

    Private WithEvents oServer As MTMSInterface.IMTMSEngine

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Call InitializeNotifyIcon()
    End Sub

    ''' <summary>
    ''' Field initializers run right after MyBase.New, so these icons, read from embedded resources,
    ''' exist before InitializeNotifyIcon uses them.
    ''' </summary>
    Private oStopIcon As System.Drawing.Icon = New Drawing.Icon(GetType(frmMain).Assembly.GetManifestResourceStream("Velvero.MTMS.Server.Stop.ico"))
    Private oStartIcon As System.Drawing.Icon = New Drawing.Icon(GetType(frmMain).Assembly.GetManifestResourceStream("Velvero.MTMS.Server.Start.ico"))
    Private oEmptyIcon As System.Drawing.Icon = New Drawing.Icon(GetType(frmMain).Assembly.GetManifestResourceStream("Velvero.MTMS.Server.Empty.ico"))

    ''' <summary>
    ''' Four items: 0 Start, 1 Stop, 2 a separator and 3 Exit; the state handlers address them by
    ''' these indices.
    ''' </summary>
    Private mMenuItems(3) As System.Windows.Forms.MenuItem

    Private Sub InitializeNotifyIcon()
        ' Initialize the NotifyIcon object.
        NotifyIcon = New System.Windows.Forms.NotifyIcon()
        NotifyIcon.Icon = oStopIcon
        NotifyIcon.Text = Main.Language.Translate("frmMain.NotifyIcon.Text", "Right Click for the menu")
        NotifyIcon.Visible = True

        mMenuItems(0) = New MenuItem(Main.Language.Translate("frmMain.NotifyIcon.MenuItem.Start.Text", "Start"), AddressOf StartServer)
        mMenuItems(0).Enabled = True

        mMenuItems(1) = New MenuItem(Main.Language.Translate("frmMain.NotifyIcon.MenuItem.Stop.Text", "Stop"), AddressOf StopServer)
        mMenuItems(1).Enabled = False

        mMenuItems(2) = New MenuItem("-")

        mMenuItems(3) = New MenuItem(Main.Language.Translate("frmMain.NotifyIcon.MenuItem.Exit.Text", "Exit"), AddressOf ExitServer)

        ' Assign the menu to NotifyIcon.
        NotifyIcon.ContextMenu = New ContextMenu(mMenuItems)
    End Sub


    Private Sub ExitServer(ByVal sender As Object, ByVal e As EventArgs)
        If (MsgBox(Main.Language.Translate("frmMain.MsgBox.ExitServer", "Do you want to end server?"), MsgBoxStyle.YesNo, Main.Language.Translate("frmMain.MsgBox.Title", "MTMS Server")) = MsgBoxResult.No) Then Exit Sub

        ' Hiding the icon first removes it from the tray before the loop in Main ends and Main
        ' calls StopServer.
        NotifyIcon.Visible = False
        Application.Exit()
    End Sub

    Friend Sub StopServer(ByVal sender As Object, ByVal e As EventArgs)
        ' Does nothing when no engine is held, so Main may call it after the loop whether or not a
        ' start succeeded.
        If (oServer Is Nothing) Then Exit Sub

        oServer.ServerStop()
        oServer = Nothing
    End Sub

    Friend Sub StartServer(ByVal sender As Object, ByVal e As EventArgs)
        Try
            mMenuItems(0).Enabled = False
            ' The empty icon marks the attempt; each failure path below restores the stop icon and
            ' the Start item.
            NotifyIcon.Icon = oEmptyIcon

            oServer = ResolveEngineXml(AppDomain.CurrentDomain.BaseDirectory & "Settings.xml")
            If (oServer Is Nothing) Then
                oServer = ResolveEngineFile()
                If (oServer Is Nothing) Then
                    mMenuItems(0).Enabled = True
                    NotifyIcon.Icon = oStopIcon
                    Exit Sub
                End If
            End If

            oServer.Settings(AppDomain.CurrentDomain.BaseDirectory & "Settings.xml")
            If (Not oServer.ServerStart()) Then
                oServer = Nothing
                mMenuItems(0).Enabled = True
                NotifyIcon.Icon = oStopIcon
            End If
        Catch
            oServer = Nothing
            mMenuItems(0).Enabled = True
            NotifyIcon.Icon = oStopIcon
        End Try
    End Sub


    Private Sub oServer_ServerStarted() Handles oServer.ServerStarted
        mMenuItems(0).Enabled = False
        mMenuItems(1).Enabled = True
        NotifyIcon.Icon = oStartIcon
    End Sub

    Private Sub oServer_ServerStopped() Handles oServer.ServerStopped
        mMenuItems(0).Enabled = True
        mMenuItems(1).Enabled = False
        NotifyIcon.Icon = oStopIcon
        ' Setting the WithEvents field to Nothing also detaches these handlers until the next
        ' start.
        oServer = Nothing
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = Main.Language.Translate("frmMain.Text", "MTMS Server")
    End Sub
End Class
