''' <summary>
''' Tests the fetching of missing files through MTMSConnection, from an update folder or an HTTP
''' server, along with engine loading, text translation and the tray and statistics windows that
''' start and stop the engine. The MTMSConnection fields are shared module state, so SetUp resets
''' them and gives each test a fresh temporary folder, which TearDown deletes. Tests that add or
''' move files in the program's folder undo it in Finally blocks, because later tests need
''' Settings.xml and the engine library in place. Accepts probes the port from Settings.xml to tell
''' whether an engine is listening.
''' </summary>
<TestFixture>
Public Class ServerTests
    ''' <summary>
    ''' The paths below are built by plain concatenation, so they rely on BaseDirectory ending in a
    ''' separator.
    ''' </summary>
    Private Shared ReadOnly sBase As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>The port of the Settings.xml that the build puts beside the program.</summary>
    Private Shared ReadOnly iPort As Integer = CInt(XElement.Load(sBase & "Settings.xml").@port)
    Private sFolder As String

    <SetUp>
    Public Sub SetUp()
        ' The trailing separator lets the tests write sFolder & "name".
        sFolder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sFolder)
        ' A value left over from an earlier test would send later fetches to a folder that
        ' TearDown has already deleted, or to a server that has been closed.
        MTMSConnection.MTMSInstallMode = False
        MTMSConnection.MTMSUpdatePath = ""
        MTMSConnection.MTMSUpdateServer = ""
    End Sub

    <TearDown>
    Public Sub TearDown()
        IO.Directory.Delete(sFolder, True)
    End Sub

    ''' <summary>
    ''' A connection succeeds only while something listens on the port; Using closes it at once, and
    ''' a refused connection lands in the Catch as False.
    ''' </summary>
    Private Shared Function Accepts(ByVal iAtPort As Integer) As Boolean
        Try
            Using oClient As New Net.Sockets.TcpClient("127.0.0.1", iAtPort)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    <Test>
    Public Sub MissingLibraryIsFetchedFromTheUpdateFolder()
        IO.File.WriteAllText(sFolder & "Fetched.dll", "library")
        MTMSConnection.MTMSUpdatePath = sFolder
        Try
            ' LoadMissingDLL keeps only the simple name, so this call copies sFolder &
            ' "Fetched.dll" to sBase & "Fetched.dll".
            MTMSConnection.LoadMissingDLL("Fetched, Version=1.0.0.0, Culture=neutral, PublicKeyToken=f9ed5938e556e91c")
            ' With no Absent.dll in the folder, File.Copy throws, LoadMissingFile swallows the
            ' exception, and no file appears.
            MTMSConnection.LoadMissingDLL("Absent, Version=1.0.0.0")
            Assert.AreEqual("library", IO.File.ReadAllText(sBase & "Fetched.dll"))
            Assert.IsFalse(IO.File.Exists(sBase & "Absent.dll"))
        Finally
            ' The copy does not overwrite, so a leftover Fetched.dll would make the next run's
            ' copy fail silently and test the old file.
            IO.File.Delete(sBase & "Fetched.dll")
        End Try
    End Sub

    <Test>
    Public Sub MissingLibraryIsFetchedFromTheUpdateServer()
        IO.File.WriteAllText(sFolder & "Fetched.dll", "library")
        ' Port 0 lets the system pick a free port, and stopping the listener frees that port for
        ' the HttpListener.
        Dim oFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oFree.Start()
        Dim iServerPort As Integer = CType(oFree.LocalEndpoint, Net.IPEndPoint).Port
        oFree.Stop()

        ' Serves the folder as the update server does, a file a request, 404 when it is missing.
        Dim oServer As New Net.HttpListener
        oServer.Prefixes.Add("http://127.0.0.1:" & iServerPort & "/")
        oServer.Start()
        ' The loop serves exactly two requests, one for each LoadMissingDLL call below, because
        ' GetContext blocks until a request arrives.
        Dim oServing As Task = Task.Run(Sub()
                                            For iRequest As Integer = 1 To 2
                                                Dim oContext As Net.HttpListenerContext = oServer.GetContext()
                                                ' A request for "/Fetched.dll" maps to sFolder &
                                                ' "Fetched.dll".
                                                Dim sFile As String = sFolder & IO.Path.GetFileName(oContext.Request.Url.AbsolutePath)
                                                If IO.File.Exists(sFile) Then
                                                    Dim aryData() As Byte = IO.File.ReadAllBytes(sFile)
                                                    oContext.Response.OutputStream.Write(aryData, 0, aryData.Length)
                                                Else
                                                    ' The 404 makes WebClient.DownloadFile throw, and
                                                    ' LoadMissingFile swallows that exception.
                                                    oContext.Response.StatusCode = 404
                                                End If
                                                oContext.Response.Close()
                                            Next
                                        End Sub)
        MTMSConnection.MTMSUpdateServer = "127.0.0.1:" & iServerPort
        Try
            MTMSConnection.LoadMissingDLL("Fetched, Version=1.0.0.0, Culture=neutral, PublicKeyToken=50b3ee64d6eed2dc")
            MTMSConnection.LoadMissingDLL("Absent, Version=1.0.0.0")
            ' DownloadFile is synchronous, so both requests have been served by now; the wait only
            ' confirms that the loop has ended.
            Assert.IsTrue(oServing.Wait(5000))
            Assert.AreEqual("library", IO.File.ReadAllText(sBase & "Fetched.dll"))
            Assert.IsFalse(IO.File.Exists(sBase & "Absent.dll"))
        Finally
            oServer.Close()
            IO.File.Delete(sBase & "Fetched.dll")
        End Try
    End Sub

    <Test>
    Public Sub EngineLibraryAndSettingsAreFetchedInInstallModeOnly()
        ' The settings file's library attribute points into this empty subfolder, so the test can
        ' see whether anything was fetched there.
        Dim sInstall As String = sFolder & "install" & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sInstall)
        IO.File.Copy(sBase & "MTMSServerEngV4.dll", sFolder & "MTMSServerEngV4.dll")
        IO.File.WriteAllText(sFolder & "Settings.xml", "<MTMSServer library=""" & sInstall & "MTMSServerEngV4.dll"" />")
        MTMSConnection.MTMSUpdatePath = sFolder

        ' With install mode off, nothing may be fetched, so the test expects no settings, no
        ' engine and an empty install folder.
        Assert.IsNull(ResolveEngineXml(sInstall & "Settings.xml"))
        Assert.IsNull(LoadEngine(sInstall & "MTMSServerEngV4.dll", "Velvero.MTMS.Server.MTMSServer"))
        Assert.IsEmpty(IO.Directory.GetFiles(sInstall))

        ' With install mode on, the test expects Settings.xml to be fetched from sFolder and the
        ' library that its library attribute names to land in the install folder.
        MTMSConnection.MTMSInstallMode = True
        Assert.IsNotNull(ResolveEngineXml(sInstall & "Settings.xml"))
        Assert.IsTrue(IO.File.Exists(sInstall & "MTMSServerEngV4.dll"))
    End Sub

    <Test>
    Public Sub TextsAreTranslatedByIDAndOtherwiseKeepTheirDefault()
        IO.File.WriteAllText(sFolder & "MTMSServerLanguage.xml", "<Language><Text ID=""frmMain.MsgBox.Title"" Text=""Serveur MTMS"" /></Language>")
        Dim oLanguage As New Language(sFolder & "MTMSServerLanguage.xml")
        ' The ID is found, so its text replaces the default; an unknown ID or a missing language
        ' file both yield the default.
        Assert.AreEqual("Serveur MTMS", oLanguage.Translate("frmMain.MsgBox.Title", "MTMS Server"))
        Assert.AreEqual("Stop", oLanguage.Translate("frmDebug.cmdStop.Text", "Stop"))
        Assert.AreEqual("MTMS Server", New Language(sFolder & "Absent.xml").Translate("frmMain.MsgBox.Title", "MTMS Server"))
    End Sub

    <Test>
    Public Sub TrayStartsTheEngineOfTheSettingsAndStopsIt()
        Using oForm As New frmMain
            Dim oMenu As Menu.MenuItemCollection = oForm.NotifyIcon.ContextMenu.MenuItems
            ' The handlers are called directly with no sender or arguments; item 0 is expected to
            ' be start and item 1 stop, with their enabled states swapping.
            oForm.StartServer(Nothing, Nothing)
            Assert.IsTrue(Accepts(iPort))
            Assert.IsFalse(oMenu(0).Enabled)
            Assert.IsTrue(oMenu(1).Enabled)

            oForm.StopServer(Nothing, Nothing)
            Assert.IsFalse(Accepts(iPort))
            Assert.IsTrue(oMenu(0).Enabled)
            Assert.IsFalse(oMenu(1).Enabled)
            ' Hiding the icon before disposal keeps a stale icon from lingering in the tray.
            oForm.NotifyIcon.Visible = False
        End Using
    End Sub

    <Test>
    Public Sub TakenPortOrMissingSettingsLeavesTheServerStopped()
        ' Holding the port makes the engine's listener fail to start, so ServerStart returns
        ' False.
        Dim oTaken As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, iPort)
        oTaken.Start()
        Try
            Using oForm As New frmMain
                Dim oStopIcon As Drawing.Icon = oForm.NotifyIcon.Icon
                oForm.StartServer(Nothing, Nothing)
                Assert.IsTrue(oForm.NotifyIcon.ContextMenu.MenuItems(0).Enabled)
                Assert.IsFalse(oForm.NotifyIcon.ContextMenu.MenuItems(1).Enabled)

                ' Without Settings.xml the engine of the newest library throws in Settings.
                IO.File.Move(sBase & "Settings.xml", sFolder & "Settings.xml")
                ' With the settings file moved away, the start is expected to fail, leaving the
                ' start item enabled and the stopped icon unchanged.
                oForm.StartServer(Nothing, Nothing)
                Assert.IsTrue(oForm.NotifyIcon.ContextMenu.MenuItems(0).Enabled)
                Assert.AreSame(oStopIcon, oForm.NotifyIcon.Icon)
                oForm.NotifyIcon.Visible = False
            End Using
        Finally
            ' The move back runs only if the file was actually moved, since the test can fail
            ' before the move.
            If IO.File.Exists(sFolder & "Settings.xml") Then IO.File.Move(sFolder & "Settings.xml", sBase & "Settings.xml")
            oTaken.Stop()
        End Try
    End Sub

    <Test>
    Public Sub StatisticsWindowShowsAndRefreshesTheStatisticsUntilClosed()
        Dim oForm As New frmDebug
        oForm.Show()
        ' A start that throws leaves no engine to show statistics of.
        IO.File.Move(sBase & "Settings.xml", sFolder & "Settings.xml")
        Try
            oForm.cmdStart.PerformClick()
            oForm.cmdStats.PerformClick()
            ' The failed start leaves no engine, so the statistics button writes nothing.
            Assert.AreEqual("", oForm.txtLog.Text)
        Finally
            IO.File.Move(sFolder & "Settings.xml", sBase & "Settings.xml")
        End Try

        oForm.cmdStart.PerformClick()
        oForm.cmdStats.PerformClick()
        ' The text comes from the engine's Stats2String, whose first line is "Port: " followed by
        ' the port.
        StringAssert.Contains("Port: " & iPort, oForm.txtLog.Text)

        ' The timer refreshes the statistics once a second.
        oForm.txtLog.Text = ""
        ' The loop polls for up to three seconds, pumping messages because a Forms timer ticks
        ' only through the message loop; the sleep keeps the loop from spinning.
        Dim dtUntil As Date = Now.AddSeconds(3)
        While oForm.txtLog.Text = "" AndAlso Now < dtUntil
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        StringAssert.Contains("Port: " & iPort, oForm.txtLog.Text)

        oForm.Close()
        ' Closing the window is expected to stop the engine, so the port refuses connections.
        Assert.IsFalse(Accepts(iPort))
    End Sub

    <Test>
    Public Sub NewestEngineLibraryOfTheProgramsFolderIsTaken()
        ' Dir must search the program's folder, not the current one, and rank V10 above V9_1.
        Environment.CurrentDirectory = sFolder
        ' The V9_1 file is not a valid library and V10 is a working copy, so a non-Nothing result
        ' shows that V10 was chosen.
        IO.File.WriteAllText(sBase & "MTMSServerEngV9_1.dll", "not a library")
        IO.File.Copy(sBase & "MTMSServerEngV4.dll", sBase & "MTMSServerEngV10.dll")
        Try
            Assert.IsNotNull(ResolveEngineFile())
        Finally
            ' Restoring the current directory keeps later tests that use relative paths working.
            Environment.CurrentDirectory = sBase
            IO.File.Delete(sBase & "MTMSServerEngV9_1.dll")
            IO.File.Delete(sBase & "MTMSServerEngV10.dll")
        End Try
    End Sub

    <Test>
    Public Sub NoEngineWithoutLibraryOrFromAClassThatIsNoEngine()
        IO.File.WriteAllText(sFolder & "Settings.xml", "<MTMSServer class=""Velvero.MTMS.Server.MTMSServer"" />")
        ' A class attribute without a library attribute is expected to yield no engine.
        Assert.IsNull(ResolveEngineXml(sFolder & "Settings.xml"))
        ' frmDebug exists in the program but is expected to be rejected as an engine.
        Assert.IsNull(LoadEngine("MTMSServer.exe", "Velvero.MTMS.Server.frmDebug"))
    End Sub
End Class
