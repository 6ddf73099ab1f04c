Module modServiceHandlers

    ''' <summary>
    ''' Runs once when the service starts, and the steps must stay in this order: the licence check
    ''' sets the demo flag, the registry supplies the config folder, then the collections, system,
    ''' timers, auto lists and web server are built. Any error jumps to the handler below, which
    ''' throws it on to the service host, so the service fails to start instead of running without
    ''' the steps after the failing one.
    ''' </summary>
    Friend Sub ServiceStart(ByVal args() As String)
        On Error GoTo ErrorHandler
        Dim strTest As String
        Dim strConfigFilePath As String

        ' Demo mode is on whenever TestKey rejects the licence info.
        If TestKey(GetLicenseInfo) Then
            boolDemoMode = False
        Else
            boolDemoMode = True
        End If

        ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Software Authority\CodecControl\Reg", "ConfigFile", strConfigFilePath)
        If strConfigFilePath = "" Then
            'The path has not been setup yet.
            strMasterFilePath = ""
        Else
            strMasterFilePath = strConfigFilePath
            ' This takes the last character of the path. For example, "C:\Cfg" ends in "g", so a
            ' backslash is added to give "C:\Cfg\", while "C:\Cfg\" is left as it is.
            strTest = strMasterFilePath.Substring(Len(strMasterFilePath) - 1, 1)
            If strTest <> "\" Then
                strMasterFilePath = strMasterFilePath & "\"
            End If
            ' A folder that does not exist is treated the same as an unset path, so later code
            ' sees a single empty state.
            If System.IO.Directory.Exists(strMasterFilePath) = False Then
                strMasterFilePath = ""
            End If
        End If

        'Initialize the ipPermissions collection, an array for transfers and a collection of connections
        collAuthentIPs = New Collection
        collActiveConnections = New Collection
        collAutoLists = New Collection
        collUsers = New Collection
        collCodecTypes = New Collection
        collCodecs = New Collection
        collMessages = New Collection
        ' ReDim without Preserve gives indexes 0 to 50 (51 slots) and drops any earlier contents.
        ReDim FileArray(50)
        ReDim FileLocationArray(50)
        ' This runs only after the collections are fresh and strMasterFilePath has been settled.
        InitializeSystem()
        'Start counters
        objStatCounter = New clsStatusCount
        ' ServiceStop disables these same two timer objects.
        objStatCounter.Enabled = True

        objLoginCounter = New clsLoginTimer
        objLoginCounter.Enabled = True

        FillAutoListLocations()

        ClientMaster = New clsWebServer
        Exit Sub
ErrorHandler:
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' The timers are switched off first, then the web server is terminated and each codec
    ''' destroyed, then every shared collection and array is reset to the empty state ServiceStart
    ''' builds. The empty Catch swallows any exception, which also skips the cleanup after the step
    ''' that failed.
    ''' </summary>
    Friend Sub ServiceStop()
        'close all open connections and kill them if they are not already done.
        Dim i As ICodec
        objStatCounter.Enabled = False
        objLoginCounter.Enabled = False
        Try
            ClientMaster.Terminate()
            ' Every item in collCodecs is treated as an ICodec and must support Destroy.
            For Each i In collCodecs
                i.Destroy()
                i = Nothing
            Next
            i = Nothing
            collAuthentIPs = New Collection
            collActiveConnections = New Collection
            collAutoLists = New Collection
            collUsers = New Collection
            collCodecTypes = New Collection
            collCodecs = New Collection
            collMessages = New Collection
            ReDim FileArray(50)
            ReDim FileLocationArray(50)
        Catch
        End Try
    End Sub

    Friend Sub ServicePause()
    End Sub

    Friend Sub ServiceCustomCommand(ByVal command As Integer)

    End Sub

    Friend Sub ServiceContinue()
    End Sub

    Friend Sub ServiceShutdown()

    End Sub
End Module
