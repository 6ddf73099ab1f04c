' Keeps the codec, user, auto-dial list and option text files in step with the list views and text
' boxes on the main form held in frmMain. CreateFiles runs first to make sure each file exists and
' to add defaults (an APT list entry, an Admin user, web options). FillCodecs and FillUsers then
' load tab-separated rows into the list views, and the Update routines delete and rewrite each
' file from the current list contents. Numeric codes in the files become display labels on load
' and are mapped back from those exact labels on save. Passwords are stored through PassEncode and
' shown through PassDecode.
Option Explicit On 
Imports Microsoft.VisualBasic.Collection
Imports System.IO
Module modCommon
    'Codec Type
    Friend Enum enumCodecs
        ''' <summary>
        ''' These numbers are what the codec file stores in its second field; FillCodecs turns 0 to
        ''' 3 into the labels Unknown, Milano, Zephyr and Zephyr XStream.
        ''' </summary>
        enmelUnknown = 0
        enmelMilano = 1
        enmelZephyrClassic = 2
        enmelZephyrXStream = 3
    End Enum
    'Connection Type
    Friend Enum enumConnect
        ''' <summary>
        ''' Stored as the third field of a codec row and shown as Serial Port, Winsock Direct or
        ''' Winsock User.
        ''' </summary>
        enmelSerial = 0
        enmelWinsock = 1
        enmelUserWinsock = 2
    End Enum
    'Rights for users
    Friend Enum enumUserRights
        ''' <summary>
        ''' Stored as the third field of a Security.txt row; FillUsers and UpdateUserList translate
        ''' these to and from their display labels.
        ''' </summary>
        enmelFullControl = 0
        enmelViewOnly = 1
        enmelDialHangupOnly = 2
    End Enum
    'Master codec structure
    Friend Structure structCodec
        Friend strCodecName As String
        Friend strCodecType As String 'Milano/Zephr/Zephr XStream/Unknown
        Friend strConnType As String 'Serial Port, winsock direct, winsock user
        Friend intPort As Integer 'COM or LPT
        Friend strSettings As String 'COM/LPT setting
        Friend intChainID As Integer 'Chain ID
    End Structure

    'Master user structure
    Friend Structure structUser
        Friend strUName As String 'User Name
        Friend strUPassword As String 'Encrypted Password
        Friend intAccessLevel As Integer '0=full control, 1=view only,2=dial only
    End Structure
    'Password encode function
    Friend Function PassEncode(ByVal Password As String) As String
        ' Encodes by shifting every character code up by a seed taken from the current clock
        ' second plus 60, so the seed is between 60 and 119. The seed is stored as the first
        ' character so that PassDecode can undo the shift. For example, at second 5 the seed is
        ' 65, the output starts with "A", and "a" (97) becomes character 162. The same password
        ' encodes differently from one second to the next.
        Dim StringIndex, intSeed As Integer
        Dim tempPass As String
        intSeed = Microsoft.VisualBasic.Second(Now)
        intSeed = intSeed + 60
        tempPass = Chr(intSeed)
        For StringIndex = 1 To Len(Password)
            tempPass = tempPass + Chr(Asc(Mid(Password, StringIndex, 1)) + intSeed)
        Next StringIndex
        PassEncode = tempPass
    End Function
    'Password Decode Function
    Friend Function PassDecode(ByVal Password As String) As String
        ' Reads the seed back from the first character and subtracts it from each later character.
        ' With "A" first (65), character 162 gives 97, which is "a". An input of only one
        ' character gives an empty result.
        Dim StringIndex, intSeed As Integer
        Dim tempPass As String
        intSeed = Asc(Microsoft.VisualBasic.Left(Password, 1))
        For StringIndex = 2 To Len(Password)
            tempPass = tempPass + Chr(Asc(Mid(Password, StringIndex, 1)) - intSeed)
        Next StringIndex
        PassDecode = tempPass
    End Function
    'Validate Codec
    Friend Function ValidateCodecEdit(ByVal intEditNumber As Integer, ByVal CodecHolder As modCommon.structCodec, ByRef strMessage As String) As Boolean
        ' Checks the edited values against every codec row except the one at intEditNumber, so an
        ' index outside the list checks against all rows. Column 3 holds the port and column 4 the
        ' chain ID. Str puts a leading space before positive numbers (Str(5) is " 5"), so both
        ' sides are trimmed before they are compared. A clash sets strMessage and returns False.
        Dim k As Integer
        Dim TestItem As System.Windows.Forms.ListViewItem
        For k = 0 To frmMain.lboxcodecs.Items.Count - 1
            If k <> intEditNumber Then
                TestItem = frmMain.lboxcodecs.Items.Item(k)
                If Trim(TestItem.SubItems(3).Text) = Trim(Str(CodecHolder.intPort)) Then
                    If Trim(TestItem.SubItems(4).Text) = Trim(Str(CodecHolder.intChainID)) Then
                        strMessage = "You cannot create two codecs with the same port number and the same chain ID!"
                        Return False
                    End If
                End If
            End If
        Next k
        'Otherwise return true
        Return True
    End Function
    'AutoDial Type
    Friend Enum enumAutoDialListType
        enmelAPTList = 0
        enmelTelosList = 1
    End Enum
    'Structure of dialer information
    Friend Structure structAutoDials
        ''' <summary>
        ''' When CreateFiles reads ListLocation.txt, this holds only the values of the last row it
        ''' parsed.
        ''' </summary>
        Friend ListType As enumAutoDialListType
        Friend ListLocation As String
        Friend collDialList As Collection
    End Structure
    'The user structure used in the application (uses above stuff)
    Friend Structure structUserBase
        Friend Name As String
        Friend Password As String
        Friend Rights As enumUserRights
    End Structure
    ''' <summary>
    ''' frmMain must be assigned before any routine here runs, because they all read or fill its
    ''' list views and text boxes.
    ''' </summary>
    Friend boolclsLicense As Boolean
    Friend frmMain As frmStart
    Friend Property FileLocation() As String
        Get
            Dim objValue As Object
            ' Reads the ConfigFile value from the LocalMachine registry key; a missing value comes
            ' back as an empty string.
            modLicenseFunctions.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Software Authority\CodecControl\Reg", "ConfigFile", objValue)
            If objValue <> Nothing Then
                Return CType(objValue, String)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Writes under LocalMachine, so the process needs rights to write that registry hive.
            modLicenseFunctions.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Software Authority\CodecControl\Reg", "ConfigFile", Value)
        End Set
    End Property

    ''' <summary>
    ''' strMasterPath has file names added straight onto it, so it must end with a path separator.
    ''' strAutoDialPath is a full file path. RetrieveUserOptions is called at the end and writes to
    ''' frmMain.txtWebServPort, so frmMain must already exist.
    ''' </summary>
    Friend Sub CreateFiles(ByVal strMasterPath As String, ByVal strAutoDialPath As String, ByVal strWebPath As String)
        Dim strReadLine As String
        Dim strSplitter() As String
        Dim Users As Collection
        Dim User As structUserBase
        Dim filFile As FileStream
        Dim sReader As StreamReader
        Dim strFilePath As String
        Dim blnFoundAPT As Boolean
        Dim LisTypes As enumAutoDialListType
        Dim LisTypeHolder As structAutoDials

        'Initialize variables
        Users = New Collection

        'Check whether the files exist
        strFilePath = strMasterPath & "Codecs.txt"
        ' Opening with OpenOrCreate and closing at once only makes sure Codecs.txt and the
        ' auto-dial file exist; nothing is read.
        filFile = New FileStream(strFilePath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        sReader.Close()
        filFile.Close()
        filFile = New FileStream(strAutoDialPath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        sReader.Close()
        filFile.Close()

        strFilePath = strMasterPath & "ListLocation.txt"
        filFile = New FileStream(strFilePath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        blnFoundAPT = False
        ' Reading stops at the first empty line or at end of file, because ReadLine returns
        ' Nothing there and Nothing equals "" in Visual Basic. Only rows with exactly three tab
        ' fields count, and a first field of 0 marks an APT list.
        Do
            'Keep reading until blank
            strReadLine = sReader.ReadLine
            If strReadLine = "" Then
                Exit Do
            End If
            'Otherwise split it up
            strSplitter = Split(strReadLine, vbTab)
            If strSplitter.Length = 3 Then
                LisTypes = CType(Val(strSplitter(0)), enumAutoDialListType)
                LisTypeHolder.ListType = LisTypes
                LisTypeHolder.ListLocation = strSplitter(2)
                If LisTypeHolder.ListType = enumAutoDialListType.enmelAPTList Then
                    blnFoundAPT = True
                End If
            End If
        Loop
        sReader.Close()
        filFile.Close()
        ' Without an APT row, one is appended in the same three-field form, for example
        ' "0<tab>(APT)<tab>C:\Lists\apt.txt".
        If Not blnFoundAPT = True Then
            filFile = New FileStream(strFilePath, FileMode.Append)
            Dim sWriter As StreamWriter = New StreamWriter(filFile)
            strReadLine = "0" & vbTab & "(APT)" & vbTab & Trim(strAutoDialPath)
            sWriter.WriteLine(strReadLine)
            sWriter.Close()
        End If


        'Create and fill the users if it does not exist
        strFilePath = strMasterPath & "Security.txt"
        filFile = New FileStream(strFilePath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        Do
            'Keep reading until blank
            strReadLine = sReader.ReadLine
            If strReadLine = "" Then
                Exit Do
            End If
            'Otherwise split it up
            strSplitter = Split(strReadLine, vbTab)
            ' A row needs at least a name and a password field. Rights are read only when a third
            ' field is present; otherwise User keeps the rights from the previous row.
            If strSplitter.Length > 1 Then
                User.Name = Trim(strSplitter(0))
                User.Password = Trim(strSplitter(1))
                If strSplitter.Length > 2 Then
                    User.Rights = CType(Val(Trim(strSplitter(2))), enumUserRights)
                End If
                Users.Add(User, , , )
            End If
        Loop
        'Close the stream readers
        sReader.Close()
        filFile.Close()

        'If there aren't any users then store an admin user in to the location file
        If Users.Count = 0 Then
            filFile = New FileStream(strFilePath, FileMode.OpenOrCreate)
            Dim sWriter As StreamWriter = New StreamWriter(filFile)
            strReadLine = "Admin" & vbTab & PassEncode("Admin") & vbTab & "0"
            sWriter.WriteLine(strReadLine)
            sWriter.Close()
            filFile.Close()
            boolChangeFlag = True
        End If

        'Create and basic fill user options if the file does not exist
        strFilePath = strMasterPath & "UserOptions.txt"
        Dim strLoc As String
        ' RetrieveUserOptions returns "" when there is no non-empty WebPageDirectory entry. In
        ' that case the two default lines are written from the start of the file, with the port
        ' set to 80.
        strLoc = RetrieveUserOptions(strFilePath)
        If strLoc = "" Then
            filFile = New FileStream(strFilePath, FileMode.OpenOrCreate)
            Dim sWriter As StreamWriter = New StreamWriter(filFile)
            strReadLine = "WebPageDirectory=" & strWebPath
            sWriter.WriteLine(strReadLine)
            strReadLine = "MasterWebPort=80"
            sWriter.WriteLine(strReadLine)
            sWriter.Close()
            filFile.Close()
            boolChangeFlag = True

        End If
    End Sub
    'Load all of the user options
    Friend Function RetrieveUserOptions(ByVal strUserPath As String) As String
        Dim strLoc As String
        Dim strSplitter() As String
        Dim sReader As StreamReader
        Dim filFile As FileStream
        Dim strReadLine As String
        Dim strWebLocation As String
        ' OpenOrCreate means a missing options file is created empty and read as having no
        ' options.
        filFile = New FileStream(strUserPath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        Do
            'Keep reading until blank
            strReadLine = sReader.ReadLine
            If strReadLine = "" Then
                Exit Do
            End If
            'Otherwise split it up
            strSplitter = Split(strReadLine, "=")
            ' Only lines with exactly one "=" are used. Keys are matched without regard to case
            ' but are not trimmed. A later line overrides an earlier one.
            If strSplitter.Length = 2 Then
                Select Case LCase(strSplitter(0))
                    Case "webpagedirectory"
                        strLoc = Trim(strSplitter(1))
                        If strLoc = "" Then
                            strWebLocation = ""
                        Else
                            ' Makes sure the directory ends with a backslash, so "C:\web" becomes
                            ' "C:\web\".
                            If strLoc.Substring(Len(strLoc) - 1) <> "\" Then
                                strLoc = strLoc & "\"
                            End If
                            strWebLocation = strLoc
                        End If
                    Case "masterwebport"
                        frmMain.txtWebServPort.Text = strSplitter(1)
                End Select
            End If
        Loop
        sReader.Close()
        filFile.Close()
        ' A port that is missing, non-numeric or zero in the text box is replaced with 80.
        If Val(frmMain.txtWebServPort.Text) = 0 Then
            frmMain.txtWebServPort.Text = "80"
        End If
        RetrieveUserOptions = strWebLocation
    End Function
    'Fill in codecs
    Friend Sub FillCodecs(ByVal strCodecListPath As String)
        Dim filFile As FileStream
        Dim sReader As StreamReader
        Dim strReadLine As String
        Dim strSplitter() As String
        Dim itemValue As System.Windows.Forms.ListViewItem
        Dim strCodecType As String
        Dim strConnValue As String

        'Basic file setup
        filFile = New FileStream(strCodecListPath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        'Keep reading the file until blank
        frmMain.lboxcodecs.Items.Clear()
        Do
            'Keep reading until blank
            strReadLine = sReader.ReadLine
            If strReadLine = "" Then
                Exit Do
            End If
            'Otherwise split it up
            strSplitter = Split(strReadLine, vbTab)
            ' Rows must have exactly six tab fields, or they are skipped. Val returns 0 for a
            ' non-numeric type, which shows as Unknown; numbers outside 0 to 3 show as Milano.
            If strSplitter.Length = 6 Then
                'This one needs to be filled in
                itemValue = New System.Windows.Forms.ListViewItem
                'Set index one only for the listview box
                itemValue.Text = strSplitter(0)
                'Set the codec type in the listview box
                Select Case Val(Trim(strSplitter(1)))
                    Case 0
                        strCodecType = "Unknown"
                    Case 1
                        strCodecType = "Milano"
                    Case 2
                        strCodecType = "Zephyr"
                    Case 3
                        strCodecType = "Zephyr XStream"
                    Case Else
                        strCodecType = "Milano"
                End Select
                itemValue.SubItems.Add(strCodecType)

                'Set the connection in the listview box
                Select Case strSplitter(2)
                    Case 0
                        strConnValue = "Serial Port"
                    Case 1
                        strConnValue = "Winsock Direct"
                    Case 2
                        strConnValue = "Winsock User"
                End Select
                itemValue.SubItems.Add(strConnValue)
                ' File fields 4 and 5 are placed in list columns 5 and 4. UpdateCodecList swaps
                ' them back, so the file order is kept through a load and save, and column 4 holds
                ' what ValidateCodecEdit treats as the chain ID.
                itemValue.SubItems.Add(strSplitter(3))
                itemValue.SubItems.Add(strSplitter(5))
                itemValue.SubItems.Add(strSplitter(4))

                frmMain.lboxcodecs.Items.Add(itemValue)
            End If
        Loop
        sReader.Close()
        filFile.Close()
    End Sub
    'Fill in users
    Friend Sub FillUsers(ByVal strUserListPath As String)
        Dim filFile As FileStream
        Dim sReader As StreamReader
        Dim strReadLine As String
        Dim strSplitter() As String
        Dim itemValue As System.Windows.Forms.ListViewItem
        'Basic file setup
        filFile = New FileStream(strUserListPath, FileMode.OpenOrCreate)
        sReader = New StreamReader(filFile)
        'Keep reading the file until blank
        frmMain.LViewUsers.Items.Clear()
        Do
            'Keep reading until blank
            strReadLine = sReader.ReadLine
            If strReadLine = "" Then
                Exit Do
            End If
            'Otherwise split it up
            strSplitter = Split(strReadLine, vbTab)
            ' Only three-field rows are shown. Column 1 holds the rights label and column 2 the
            ' decoded password, which UpdateUserList encodes again on save.
            If strSplitter.Length = 3 Then
                'This one needs to be filled in
                itemValue = New System.Windows.Forms.ListViewItem
                itemValue.Text = strSplitter(0)
                Select Case Val(strSplitter(2))
                    Case 2
                        itemValue.SubItems.Add("Dial/Hangup Only")
                    Case 0
                        itemValue.SubItems.Add("Full Control")
                    Case 1
                        itemValue.SubItems.Add("View Only")
                End Select
                itemValue.SubItems.Add(PassDecode(strSplitter(1)))
                frmMain.LViewUsers.Items.Add(itemValue)
            End If
        Loop
        'Close the stream readers
        sReader.Close()
        filFile.Close()
        ' If nothing was loaded, an Admin line is written and the routine calls itself. The second
        ' pass finds that line, so the recursion stops after one level.
        If frmMain.LViewUsers.Items.Count = 0 Then
            'Store the admin when there is no one in the file
            filFile = New FileStream(strUserListPath, FileMode.OpenOrCreate)
            Dim sWriter As StreamWriter = New StreamWriter(filFile)
            Dim strTemp As String
            strTemp = "Admin" & vbTab & PassEncode("Admin") & vbTab & "0"
            sWriter.WriteLine(strTemp)
            sWriter.Close()
            filFile.Close()
            boolChangeFlag = True
            'Fill in the user list from the file stream reader
            FillUsers(strUserListPath)
        End If
    End Sub
    'Update Codec File
    Friend Sub UpdateCodecList(ByVal strCodecListPath As String)
        ' Kill removes the old file before it is rewritten, and any error, such as the file not
        ' existing, is ignored. Every list row is written again, so the list view is the only
        ' source of the file's contents.
        Dim filFile As FileStream
        Try
            'Nuke the existing file
            Kill(strCodecListPath)
        Catch
        End Try

        'Variables up the yazoo
        Dim ConControl As modCommon.enumConnect
        Dim CodecTypeValue As modCommon.enumCodecs
        Dim itemValue As System.Windows.Forms.ListViewItem
        Dim strCodecType As String
        Dim strConnValue As String

        filFile = New FileStream(strCodecListPath, FileMode.OpenOrCreate)
        Dim sWriter As StreamWriter = New StreamWriter(filFile)
        Dim strTemp As String
        For Each itemValue In frmMain.lboxcodecs.Items
            'Figure out the codec type for the file
            strCodecType = LCase(itemValue.SubItems(1).Text)
            ' Labels are mapped back case-insensitively. Any other label, including Unknown, is
            ' written as 1 (Milano), and an unmatched connection label is written as 0 (Serial
            ' Port).
            Select Case strCodecType
                Case "milano"
                    CodecTypeValue = enumCodecs.enmelMilano
                Case "zephyr"
                    CodecTypeValue = enumCodecs.enmelZephyrClassic
                Case "zephyr xstream"
                    CodecTypeValue = enumCodecs.enmelZephyrXStream
                Case Else
                    CodecTypeValue = enumCodecs.enmelMilano
            End Select
            'Figure out the connection type for the file
            strConnValue = LCase(itemValue.SubItems(2).Text)
            Select Case strConnValue
                Case "serial port"
                    ConControl = enumConnect.enmelSerial
                Case "winsock direct"
                    ConControl = enumConnect.enmelWinsock
                Case "winsock user"
                    ConControl = enumConnect.enmelUserWinsock
                Case Else
                    ConControl = enumConnect.enmelSerial
            End Select
            ' Writes file fields 4 and 5 from columns 5 and 4, which reverses the swap made by
            ' FillCodecs.
            strTemp = itemValue.Text & _
                vbTab & Trim(Str(CodecTypeValue)) & _
                vbTab & Trim(Str(ConControl)) & _
                vbTab & itemValue.SubItems(3).Text & _
                vbTab & itemValue.SubItems(5).Text & _
                vbTab & itemValue.SubItems(4).Text
            sWriter.WriteLine(strTemp)
        Next
        sWriter.Close()
        filFile.Close()
        boolChangeFlag = True
    End Sub
    'Update User List
    Friend Sub UpdateUserList(ByVal strUserListPath As String)
        Dim filFile As FileStream
        Try
            'Nuke the existing file
            Kill(strUserListPath)
        Catch
        End Try

        'Variables up the yazoo
        Dim RightsValue As modCommon.enumUserRights
        Dim itemValue As System.Windows.Forms.ListViewItem
        Dim strSecType As String
        filFile = New FileStream(strUserListPath, FileMode.OpenOrCreate)
        Dim sWriter As StreamWriter = New StreamWriter(filFile)
        Dim strTemp As String
        For Each itemValue In frmMain.LViewUsers.Items
            'Figure out the right for the file
            strSecType = LCase(itemValue.SubItems(1).Text)
            ' An unrecognised rights label is saved as full control (0).
            Select Case strSecType
                Case "full control"
                    RightsValue = enumUserRights.enmelFullControl
                Case "dial/hangup only"
                    RightsValue = enumUserRights.enmelDialHangupOnly
                Case "view only"
                    RightsValue = enumUserRights.enmelViewOnly
                Case Else
                    RightsValue = enumUserRights.enmelFullControl
            End Select
            ' Each save calls PassEncode again, so an unchanged password is usually stored as
            ' different text after every save.
            strTemp = itemValue.Text & vbTab & PassEncode(itemValue.SubItems(2).Text) & vbTab & Trim(Str(RightsValue))
            sWriter.WriteLine(strTemp)
        Next
        sWriter.Close()
        filFile.Close()
        boolChangeFlag = True
    End Sub
    'Update User Options
    Friend Sub UpdateUserOptions(ByVal strUserOptionsPath As String)
        Dim filFile As FileStream
        Try
            'Nuke the existing file
            Kill(strUserOptionsPath)
        Catch
        End Try

        'Variables up the yazoo
        Dim strInfo As String

        ' The file is rebuilt from the two text boxes, so any other lines that were in the options
        ' file are dropped.
        filFile = New FileStream(strUserOptionsPath, FileMode.OpenOrCreate)
        Dim sWriter As StreamWriter = New StreamWriter(filFile)
        strInfo = "WebPageDirectory=" & Trim(frmMain.txtWebLocation.Text)
        sWriter.WriteLine(strInfo)
        strInfo = "MasterWebPort=" & Trim(frmMain.txtWebServPort.Text)
        sWriter.WriteLine(strInfo)

        sWriter.Close()
        filFile.Close()
        boolChangeFlag = True
    End Sub
    ''' <summary>
    ''' Set to True after the codec, user and option files are written in this module; nothing here
    ''' ever sets it back to False.
    ''' </summary>
    Friend boolChangeFlag As Boolean
End Module
