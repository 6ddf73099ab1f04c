''' <summary>
''' Fills one codec profile passed in by reference, setting its single values and appending option
''' groups to its collections. Most groups are built the same way: a fresh clsGeneralInfo gets a
''' title, sometimes a MasterHeading, and an ordered list of options, then is added to one of the
''' profile's collections. Each collection therefore holds its groups, and each group its options,
''' in exactly the order written here. Two connection entries are added from one clsConnection
''' variable, each a new instance. The routine keeps no state of its
''' own; everything it sets ends up on CodecTypeEl.
''' </summary>
Friend Module modInitCodecTypes

    Friend Sub InitMilanoType(ByRef CodecTypeEl As clsCodecType)

        Dim ConnectUsingEl As New clsConnection
        Dim GeneralEl As New clsGeneralInfo
        Dim intCount As Integer

        'connect using 
        'set autodial list type first.
        CodecTypeEl.AutoDialListType = enumAutoDialListType.enmelAPTList

        'set webpagename
        CodecTypeEl.strWebPageName = "Milano.htm"

        CodecTypeEl.boolCanShareConn = True

        GeneralEl = New clsGeneralInfo

        'audio input
        'set general info audio input
        GeneralEl.strTitle = "AudioInput"

        'create an option for each audiomode
        GeneralEl.collOptions.Add("Analog")
        GeneralEl.collOptions.Add("Digital")

        ' add audio input Obj to AudioModes collection
        CodecTypeEl.collAudioModes.Add(GeneralEl)

        ' Each group starts from a fresh instance, so it does not carry the audio input group's
        ' title and options.
        GeneralEl = New clsGeneralInfo

        'audio mode 
        'set general info audio mode
        GeneralEl.strTitle = "AudioMode"


        'create an option 
        GeneralEl.collOptions.Add("Stereo")
        GeneralEl.collOptions.Add("Worldnet monofill")    '"Left only"
        GeneralEl.collOptions.Add("Dual Mono")            '"Right only"

        CodecTypeEl.collAudioModes.Add(GeneralEl)

        GeneralEl = New clsGeneralInfo

        'connect using can be collection of connection types
        ConnectUsingEl.boolIsChainable = True
        ConnectUsingEl.boolPortUser = True
        ConnectUsingEl.boolSettingsUser = False
        ConnectUsingEl.CodecType = enumCodecs.enmelMilano
        ConnectUsingEl.intConnection = enumConnect.enmelSerial
        ConnectUsingEl.intPort = 1
        ' Serial defaults are 19200 baud, no parity, 8 data bits and 1 stop bit, on port 1.
        ConnectUsingEl.strSettings = "19200,N,8,1"
        ConnectUsingEl.strSettingsCaption = "Serial Port Settings"
        ConnectUsingEl.RecieveFlag = 3

        ' The serial entry is added first, so it is the first item in collConnectUsing.
        CodecTypeEl.collConnectUsing.Add(ConnectUsingEl)

        ' The network entry is a new instance with the serial entry's boolIsChainable, boolPortUser,
        ' CodecType and RecieveFlag. Port 5000 and the host text replace the serial port and its
        ' settings string.
        ConnectUsingEl = New clsConnection
        ConnectUsingEl.boolIsChainable = True
        ConnectUsingEl.boolPortUser = True
        ConnectUsingEl.CodecType = enumCodecs.enmelMilano
        ConnectUsingEl.RecieveFlag = 3
        ConnectUsingEl.boolSettingsUser = True
        ConnectUsingEl.intConnection = enumConnect.enmelUserWinsock
        ConnectUsingEl.intPort = 5000
        ConnectUsingEl.strSettings = "127.0.0.1"
        ConnectUsingEl.strSettingsCaption = "Server Host Name or IP"
        CodecTypeEl.collConnectUsing.Add(ConnectUsingEl)

        'loopbackmode option (list).item
        'adds an option 
        'set mode = (list of available modes)
        CodecTypeEl.collLoopbackModes.Add("Off")
        CodecTypeEl.collLoopbackModes.Add("Local Loop")
        CodecTypeEl.collLoopbackModes.Add("Remote Loop")
        CodecTypeEl.collLoopbackModes.Add("APT Loop")

        'networkmode collection of options
        CodecTypeEl.collNetworkModes.Add("ISDN")
        CodecTypeEl.collNetworkModes.Add("X.21Slave")
        CodecTypeEl.collNetworkModes.Add("X.21Master")

        GeneralEl = New clsGeneralInfo

        'collSampleRates
        GeneralEl.strTitle = "Sample Rate"
        ' Sample rates are stored as text, such as "48000", unlike the integer options that the
        ' loops further down add.
        GeneralEl.collOptions.Add("44100")
        GeneralEl.collOptions.Add("48000")
        CodecTypeEl.collSampleRates.Add(GeneralEl)

        GeneralEl = New clsGeneralInfo
        'collBitrates
        GeneralEl.strTitle = "Default Bit Rate"
        GeneralEl.collOptions.Add("56K")
        GeneralEl.collOptions.Add("64K")
        CodecTypeEl.collBitrates.Add(GeneralEl)

        ' A second group with the same two options follows the default one, so collBitrates ends
        ' up holding Default first and then Current.
        GeneralEl = New clsGeneralInfo
        'collBitrates
        GeneralEl.strTitle = "Current Bit Rate"
        GeneralEl.collOptions.Add("56K")
        GeneralEl.collOptions.Add("64K")
        CodecTypeEl.collBitrates.Add(GeneralEl)

        CodecTypeEl.intLines = 8

        CodecTypeEl.strCodecName = "Milano"
        ' This is the same enumCodecs value given to the connection entries' CodecType above.
        CodecTypeEl.lngCodecType = enumCodecs.enmelMilano

        GeneralEl = New clsGeneralInfo

        'CompressionAlgorythms  '
        GeneralEl.strTitle = "CompressionType"
        'set item = (list of compressiontypes)
        GeneralEl.collOptions.Add("apt-X16")
        GeneralEl.collOptions.Add("Eapt-X16")
        GeneralEl.collOptions.Add("Eapt-X20")
        GeneralEl.collOptions.Add("Eapt-X24")
        CodecTypeEl.collCompressionAlgorythms.Add(GeneralEl)

        GeneralEl = New clsGeneralInfo

        With (GeneralEl)
            ' The six groups from here through Contacts share the Embedded Data heading and all go
            ' into collAdditionalDataTypes.
            .MasterHeading = "Embedded Data"
            .strTitle = "Aux Data Setting"
            .collOptions.Add("Off")
            .collOptions.Add("1200")
            .collOptions.Add("2400")
            .collOptions.Add("4800")
            .collOptions.Add("9600")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)


        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .MasterHeading = "Embedded Data"
            .strTitle = "Timecode Setting"
            .collOptions.Add("Off")
            .collOptions.Add("Normal")
            .collOptions.Add("Compressed")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'channel settings
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .MasterHeading = "Embedded Data"
            .strTitle = "Channel Settings"
            .collOptions.Add("AuxRight-TCLeft")
            .collOptions.Add("AuxLeft-TCRight")

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)


        'remotestatusenabled
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .MasterHeading = "Embedded Data"
            .strTitle = "Remote Status"
            .collOptions.Add("Off")
            .collOptions.Add("On")

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'RemoteStatusFront
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .MasterHeading = "Embedded Data"
            .strTitle = "Remote Status Input"
            .collOptions.Add("Rear")
            .collOptions.Add("Front")

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)


        GeneralEl = New clsGeneralInfo
        'Contacts
        With (GeneralEl)
            .MasterHeading = "Embedded Data"
            .strTitle = "Contacts"
            .collOptions.Add("NO")
            .collOptions.Add("NC")

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            ' From Imux Mode on, groups are still added to collAdditionalDataTypes but are given
            ' no MasterHeading.
            .strTitle = "Imux Mode"
            .collOptions.Add("Clear Mode")
            .collOptions.Add("Imux On")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)


        'DialTimeout
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Dial Timeout"
            ' The loop adds the integers themselves, not strings, giving 20 options from 1 to 20.
            For intCount = 1 To 20
                .collOptions.Add(intCount)
            Next
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'Send calling number
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Send Calling Number"
            .collOptions.Add("Off")
            .collOptions.Add("On")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)


        'AutoSync
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "AutoSync"
            .collOptions.Add("Off")
            .collOptions.Add("On")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'Autosetup
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Auto Setup"
            .collOptions.Add("Off")
            .collOptions.Add("On")
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'RemoteStatusInputs
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Remote Status Inputs"
            ' This gives sixteen options, 0 through 15; unlike Dial Timeout, this list starts at
            ' zero.
            For intCount = 0 To 15
                .collOptions.Add(intCount)
            Next

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'SpeedDialRedialRedial
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Speed Dial Redial Redial"
            .collOptions.Add("Off")
            .collOptions.Add("On")

        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        'SpeedDialRedialFrontInput
        GeneralEl = New clsGeneralInfo
        With (GeneralEl)
            .strTitle = "Speed Dial Redial Front Input"
            ' The loop gives 1 to 5 and the extra Add appends 9, so the list is 1, 2, 3, 4, 5, 9,
            ' with nothing between 5 and 9.
            For intCount = 1 To 5
                .collOptions.Add(intCount)
            Next
            .collOptions.Add(9)
        End With
        CodecTypeEl.collAdditionalDataTypes.Add(GeneralEl)

        CodecTypeEl.lngStatCountTime = 700
        CodecTypeEl.lngStatCountTime = 1100


    End Sub


End Module
