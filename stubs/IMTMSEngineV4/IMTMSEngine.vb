''' <summary>
''' Stand-in for the engine interface library IMTMSEngineV4.dll, which this project does not ship:
''' only the members the server calls.
''' </summary>
Public Interface IMTMSEngine
    Event ServerStarted()
    Event ServerStopped()

    ''' <summary>Hands the engine the path of its settings file.</summary>
    Sub Settings(ByVal sSettingXML As String)
    ''' <summary>Raises ServerStarted and returns True once the engine runs.</summary>
    Function ServerStart() As Boolean
    ''' <summary>Raises ServerStopped once the engine is stopped.</summary>
    Sub ServerStop()
    Function Stats2String(ByVal oOptions As Object) As String
End Interface
