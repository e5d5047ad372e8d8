' Turns a configured or discovered engine library into a live MTMSInterface.IMTMSEngine instance.
' ResolveEngineXml reads the library path and class name from a settings file, and
' ResolveEngineFile picks the highest-versioned MTMSServerEng*.dll in the base directory. Both
' hand their choice to LoadEngine, which loads the assembly and creates the class by reflection.
' Each function catches every exception and returns Nothing, so callers need only a Nothing check
' before trying the next source.
Imports System.Xml

Friend Module Common
    Friend Function LoadEngine(ByVal sLibrary As String, ByVal sClass As String) As MTMSInterface.IMTMSEngine
        Try
            ' A name without a directory separator is taken relative to the base directory:
            ' "Eng.dll" becomes the base directory plus "Eng.dll".
            If (InStr(sLibrary, IO.Path.DirectorySeparatorChar) <= 0) Then
                sLibrary = AppDomain.CurrentDomain.BaseDirectory & sLibrary
            End If

            If (Not System.IO.File.Exists(sLibrary)) Then
                MTMSConnection.LoadMissingLibrary(sLibrary)
            End If

            Dim oAssembly As System.Reflection.Assembly
            Dim oClass As Type

            oAssembly = System.Reflection.Assembly.LoadFrom(sLibrary)
            oClass = oAssembly.GetType(sClass)

            If (oClass Is Nothing) Then Return Nothing

            Dim oBndFlags As System.Reflection.BindingFlags
            oBndFlags = Reflection.BindingFlags.DeclaredOnly _
                Or Reflection.BindingFlags.Instance _
                Or Reflection.BindingFlags.Public _
                Or Reflection.BindingFlags.NonPublic

            ' An empty member name with CreateInstance calls the parameterless constructor, public
            ' or not; if the object does not implement IMTMSEngine, the cast throws and the Catch
            ' returns Nothing.
            Return CType(oClass.InvokeMember("", oBndFlags Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing), MTMSInterface.IMTMSEngine)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function ResolveEngineXml(ByVal sSettingXML As String) As MTMSInterface.IMTMSEngine
        Try
            Dim sLibrary As String
            Dim sClass As String

            Dim oXmlDoc As XmlDocument
            Dim oXmlNode As XmlNode
            Dim oXmlAttribute As XmlAttribute

            oXmlDoc = New XmlDocument
            ' With no resolver, the loaded document cannot pull in external DTDs or entities.
            oXmlDoc.XmlResolver = Nothing
            If (InStr(sSettingXML, IO.Path.DirectorySeparatorChar) <= 0) Then
                sSettingXML = AppDomain.CurrentDomain.BaseDirectory & sSettingXML
            End If

            If (Not System.IO.File.Exists(sSettingXML)) Then
                MTMSConnection.LoadMissingSettings(sSettingXML)
            End If

            oXmlDoc.Load(sSettingXML)
            ' The root element must be named MTMSServer; if it is not, the node is Nothing, the
            ' attribute loop throws, and the function returns Nothing.
            oXmlNode = oXmlDoc.SelectSingleNode("MTMSServer")

            ' Default class, kept when the element has neither an assembly nor a class attribute;
            ' attribute names match in any case, and a later one overwrites an earlier one.
            sClass = "Velvero.MTMS.Server.MTMSServer"
            For Each oXmlAttribute In oXmlNode.Attributes
                Select Case LCase(oXmlAttribute.Name)
                    Case "library"
                        sLibrary = oXmlAttribute.Value
                    Case "assembly", "class"
                        sClass = oXmlAttribute.Value
                End Select
            Next

            If (sLibrary Is Nothing) OrElse (sLibrary.Length = 0) Then Return Nothing
            If (sClass Is Nothing) OrElse (sClass.Length = 0) Then Return Nothing

            Return LoadEngine(sLibrary, sClass)
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function ResolveEngineFile() As MTMSInterface.IMTMSEngine
        Try
            Dim sLibrary As String
            Dim sVersion As String

            ' Dir searches the base directory and returns bare file names, which LoadEngine
            ' resolves against the base directory.
            Dim sRet As String = Dir(AppDomain.CurrentDomain.BaseDirectory & "MTMSServerEng*.dll")
            ' The first match is the starting choice, and the empty sVersion makes the loop accept
            ' it; with no match the loop is skipped and the empty name goes on to LoadEngine.
            sLibrary = sRet
            sVersion = ""

            While sRet <> ""
                ' Strips the prefix, the extension and a leading v, then turns underscores into
                ' dots: MTMSServerEngV4_2.dll gives V4_2.dll, then V4_2, then 4_2 and finally 4.2.
                Dim sFileVersion As String = Mid(sRet, 1 + Len("MTMSServerEng"))

                If InStr(sFileVersion, ".") <> 0 Then
                    sFileVersion = Left(sFileVersion, InStr(sFileVersion, ".") - 1)
                End If

                If LCase(Left(sFileVersion, 1)) = "v" Then
                    sFileVersion = Mid(sFileVersion, 2)
                End If
                sFileVersion = Replace(sFileVersion, "_", ".")

                ' Versions are compared as numbers, so "10" ranks above "9.1".
                If sVersion = "" OrElse New Version(sVersion & ".0") < New Version(sFileVersion & ".0") Then
                    sVersion = sFileVersion
                    sLibrary = sRet
                End If
                sRet = Dir()
            End While

            Return LoadEngine(sLibrary, "Velvero.MTMS.Server.MTMSServer")
        Catch
            Return Nothing
        End Try
    End Function


End Module
