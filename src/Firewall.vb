''' <summary>
''' Makes sure the firewall interop assembly sits beside the executable, unpacking it from a
''' gzip-compressed embedded resource if it is missing, and then adds rules to the current Windows
''' Firewall profile. These rules are two authorized programs from the application folder, plus port
''' 5070 opened for both UDP and TCP. Main drives the run. openFirewall first calls setProfile,
''' which stores the profile in the shared fwProfile field, and then adds each rule. getInstance
''' turns a string key into a COM object created from a fixed CLSID.
''' </summary>
Module Firewall
    ''' <summary>
    ''' Only setProfile assigns this, so it must run before openFirewall touches any rule
    ''' collection.
    ''' </summary>
    Private fwProfile As NetFwTypeLib.INetFwProfile

    Sub Main()
        Try
            ' Extraction happens only when the file is absent; an existing copy is left as is,
            ' whatever its contents.
            If Dir(My.Application.Info.DirectoryPath & "\Interop.NetFwTypeLib.dll", FileAttribute.Normal) = "" Then
                ' Write resource to file from memory
                Using outfile As System.IO.FileStream = System.IO.File.Create(My.Application.Info.DirectoryPath & "\Interop.NetFwTypeLib.dll")
                    ' The resource name must match the embedded resource exactly; a failure to
                    ' open or decompress it throws and ends up in the Catch below.
                    Using gzipStream As New System.IO.Compression.GZipStream(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("tifwmgr.Interop.NetFwTypeLib.dll.zip"), System.IO.Compression.CompressionMode.Decompress)
                        ' The copy goes one byte at a time; ReadByte returns -1 at end of stream,
                        ' and every other value fits in 0–255, so the Byte conversion cannot
                        ' overflow.
                        Dim itemp As Integer = gzipStream.ReadByte
                        Do While (itemp <> -1)
                            outfile.WriteByte(CType(itemp, Byte))
                            itemp = gzipStream.ReadByte
                        Loop
                    End Using
                End Using
            End If
            ' Extraction must happen before this call, because openFirewall is the first code that
            ' uses the interop types. Any failure here or above ends the program silently, with
            ' exit code 1.
            openFirewall()
        Catch
            ' This bare Catch swallows every exception, so exit code 1 is the only sign that the
            ' run failed.
            Environment.ExitCode = 1
        End Try
    End Sub

    Public Sub openFirewall()
        ' This call must come first so that fwProfile is set before any of the collections below
        ' are read.
        setProfile()
        Dim objAuth As NetFwTypeLib.INetFwAuthorizedApplication
        Dim objAuthApps As NetFwTypeLib.INetFwAuthorizedApplications
        Dim objPort As NetFwTypeLib.INetFwOpenPort
        Dim objPorts As NetFwTypeLib.INetFwOpenPorts

        'Add  Auth App
        Dim objAuth2 As NetFwTypeLib.INetFwAuthorizedApplication
        Dim objAuthApps2 As NetFwTypeLib.INetFwAuthorizedApplications
        objAuthApps2 = fwProfile.AuthorizedApplications
        ' The key must match a Case in getInstance exactly; an unknown key yields Nothing, and the
        ' next property assignment then throws.
        objAuth2 = getInstance("INetAuthApp")
        objAuth2.Name = "TekIVR Service"
        objAuth2.ProcessImageFileName = My.Application.Info.DirectoryPath & "\TekIVR.exe"
        objAuthApps2.Add(objAuth2)
        objAuthApps2 = Nothing

        'Add Auth App
        objAuthApps = fwProfile.AuthorizedApplications
        objAuth = getInstance("INetAuthApp")
        objAuth.Name = "TekIVR Manager"
        objAuth.ProcessImageFileName = My.Application.Info.DirectoryPath & "\TIManager.exe"
        objAuthApps.Add(objAuth)
        objAuthApps = Nothing

        'Add Port
        Dim objUdpPort As NetFwTypeLib.INetFwOpenPort
        Dim objUdpPorts As NetFwTypeLib.INetFwOpenPorts
        objUdpPorts = fwProfile.GloballyOpenPorts
        objUdpPort = getInstance("INetOpenPort")
        ' Each open-port entry carries a single protocol, so port 5070 is added twice, here as UDP
        ' and below as TCP.
        objUdpPort.Port = 5070
        objUdpPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_UDP
        objUdpPort.Name = "TekIVR SIP Signalling (UDP)"
        objUdpPorts.Add(objUdpPort)
        objUdpPorts = Nothing


        'Add Port
        objPorts = fwProfile.GloballyOpenPorts
        objPort = getInstance("INetOpenPort")
        objPort.Port = 5070
        objPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP
        objPort.Name = "TekIVR SIP Signalling (TCP)"
        objPorts.Add(objPort)
        objPorts = Nothing

    End Sub
    Private Sub setProfile()
        Dim objMgr As NetFwTypeLib.INetFwMgr
        Dim objPolicy As NetFwTypeLib.INetFwPolicy

        objMgr = getInstance("INetFwMgr")
        objPolicy = objMgr.LocalPolicy
        fwProfile = objPolicy.CurrentProfile
        objMgr = Nothing
        objPolicy = Nothing

    End Sub
    Private Function getInstance(ByVal typeName As String) As Object
        Dim fwMgrType As Type
        Dim fwAppType As Type
        Dim fwPortType As Type
        Dim cGuid As System.Guid

        Select Case typeName
            Case "INetFwMgr"
                cGuid = New Guid("{304CE942-6E39-40D8-943A-B913C40C9CD4}")
                ' Failures such as an unavailable COM class show up as exceptions here or at
                ' CreateInstance and propagate up to Main.
                fwMgrType = Type.GetTypeFromCLSID(cGuid)
                getInstance = Activator.CreateInstance(fwMgrType)
            Case "INetAuthApp"
                cGuid = New Guid("{EC9846B3-2762-4A6B-A214-6ACB603462D2}")
                fwAppType = Type.GetTypeFromCLSID(cGuid)
                getInstance = Activator.CreateInstance(fwAppType)
            Case "INetOpenPort"
                cGuid = New Guid("{0CA545C6-37AD-4A6C-BF92-9F7610067EF5}")
                fwPortType = Type.GetTypeFromCLSID(cGuid)
                getInstance = Activator.CreateInstance(fwPortType)
            ' Unknown keys return Nothing rather than throwing, which leaves the failure to the
            ' caller's first use of the result.
            Case Else
                getInstance = Nothing
        End Select
    End Function

End Module
