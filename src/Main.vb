''' <summary>
''' Parses the command line, makes sure the engine interface library is present, and then runs the
''' server either in the statistics dialog or behind a hidden tray-icon form. Main registers an
''' assembly-load hook first, so every assembly loaded afterwards, including engines loaded by
''' Common, has its references checked. Missing references are requested from MTMSConnection. The
''' shared Language instance reads MTMSServerLanguage.xml from the base directory and supplies the
''' translated texts both forms use.
''' </summary>
Friend Module Main
Friend ReadOnly Language As New Language(AppDomain.CurrentDomain.BaseDirectory & "MTMSServerLanguage.xml")
    Private Sub ShowHelp()
        Dim sHelp As String
        sHelp = "MTMSServer [-d] [-s] [-Us<ServerAddress:Port>] [-Uf<UpdatePath>]" & vbCrLf & vbCrLf
        sHelp &= "-s Automatic server start" & vbCrLf
        sHelp &= "-d Display statistics window" & vbCrLf
        sHelp &= "-Us MTMSUpdate server" & vbCrLf
        sHelp &= "-Uf Update Path" & vbCrLf
        MsgBox(sHelp)
    End Sub

    <STAThread()> _
    Public Sub Main(ByVal CmdArgs() As String)
        AddHandler AppDomain.CurrentDomain.AssemblyLoad, AddressOf CurrentDomain_AssemblyLoad

        Dim bDebug As Boolean = False
        Dim bStart As Boolean = False
        For Each sCmd As String In CmdArgs
            ' Only the first two characters, lowercased, select the option, so -S and -start both
            ' mean -s; -?, an unknown option or a bad -u form shows help, and End stops the
            ' process at once.
            Select Case LCase(Left(sCmd, 2))
                Case "-?"
                    ShowHelp()
                    End
                Case "-d"
                    bDebug = True
                Case "-s"
                    bStart = True
                Case "-i"
                    MTMSConnection.MTMSInstallMode = True
                    bStart = True
                Case "-u"
                    ' The third character is compared as written, so only a lowercase s or f
                    ' works; the value is the trimmed remainder, so -Us host:80 gives host:80.
                    Select Case Mid(sCmd, 3, 1)
                        Case "s"
                            MTMSConnection.MTMSUpdateServer = Trim(Mid(sCmd, 4))
                        Case "f"
                            MTMSConnection.MTMSUpdatePath = Trim(Mid(sCmd, 4))
                        Case Else
                            ShowHelp()
                            End
                    End Select
                Case Else
                    ShowHelp()
                    End
            End Select
        Next

        ' This check runs before either form is created, and both forms hold fields typed as
        ' MTMSInterface.IMTMSEngine.
        If (Not System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "IMTMSEngineV4.dll")) Then
            MTMSConnection.LoadMissingDLL("IMTMSEngineV4, Version=4.0.3296.28062")
        End If

        If (bDebug) Then
            Dim oFrmDebug As New frmDebug
            oFrmDebug.Start = bStart
            oFrmDebug.ShowDialog()
        Else
            Dim oFrmMain As New frmMain
            oFrmMain.Hide()
            If (bStart) Then
                oFrmMain.StartServer(Nothing, Nothing)
            End If

            ' Runs a message loop with no main form until Application.Exit, called from the tray
            ' menu's Exit item, and only then stops the engine.
            Application.Run()
            oFrmMain.StopServer(Nothing, Nothing)
        End If


    End Sub

    Private Sub CurrentDomain_AssemblyLoad(ByVal sender As Object, ByVal args As System.AssemblyLoadEventArgs)
        Try
            Dim oAssembly As System.Reflection.Assembly
            Dim aryAssemblies() As System.Reflection.AssemblyName

            oAssembly = args.LoadedAssembly
            aryAssemblies = oAssembly.GetReferencedAssemblies()

            If (aryAssemblies Is Nothing) Then Exit Sub
            For Each oReference As System.Reflection.AssemblyName In aryAssemblies
                ' Only references whose full name carries one of these two public key tokens, and
                ' that have no matching dll in the base directory, are requested.
                If (InStr(oReference.FullName, "PublicKeyToken=f9ed5938e556e91c") > 0) OrElse (InStr(oReference.FullName, "PublicKeyToken=50b3ee64d6eed2dc") > 0) Then
                    If (Not System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & oReference.Name & ".dll")) Then
                        MTMSConnection.LoadMissingDLL(oReference.FullName)
                    End If
                End If

            Next
        Catch
        End Try
    End Sub
End Module
