''' <summary>
''' Fetches the files the program misses from the update folder (-Uf) or, without one, from the
''' MTMSUpdate server (-Us) over HTTP. A failed fetch throws nothing and leaves the file missing.
''' </summary>
Friend Module MTMSConnection
    ''' <summary>Set by -i: the engine library and the settings file are fetched too.</summary>
    Friend MTMSInstallMode As Boolean = False
    Friend MTMSUpdatePath As String = ""
    ''' <summary>The update server as host:port.</summary>
    Friend MTMSUpdateServer As String = ""

    ''' <summary>
    ''' Takes an assembly name, "IMTMSEngineV4, Version=..." or a full name, and fetches its
    ''' library into the program's folder.
    ''' </summary>
    Friend Sub LoadMissingDLL(ByVal sAssemblyName As String)
        LoadMissingFile(AppDomain.CurrentDomain.BaseDirectory & New Reflection.AssemblyName(sAssemblyName).Name & ".dll")
    End Sub

    Friend Sub LoadMissingLibrary(ByVal sLibrary As String)
        If (MTMSInstallMode) Then LoadMissingFile(sLibrary)
    End Sub

    Friend Sub LoadMissingSettings(ByVal sSettingXML As String)
        If (MTMSInstallMode) Then LoadMissingFile(sSettingXML)
    End Sub

    Private Sub LoadMissingFile(ByVal sFile As String)
        Dim sName As String = IO.Path.GetFileName(sFile)
        Try
            If (MTMSUpdatePath.Length > 0) Then
                IO.File.Copy(IO.Path.Combine(MTMSUpdatePath, sName), sFile)
            ElseIf (MTMSUpdateServer.Length > 0) Then
                Using oClient As New Net.WebClient
                    oClient.DownloadFile("http://" & MTMSUpdateServer & "/" & sName, sFile)
                End Using
            End If
        Catch
        End Try
    End Sub
End Module
