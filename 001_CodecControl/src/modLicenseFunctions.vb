' Builds and checks machine-bound license strings from the computer name, processor identifier and
' Windows product IDs that it reads via the Win32 API and the local-machine registry.
' GetComputerInfo fills the shared MyComputer record, and both GenerateRequestCode and TestKey
' call it first, so everything after it reads fresh values. Both then derive an eight-letter T/F
' presence string from that record, which picks the sources and sets parity rules. The license
' text itself is stored and read back as the "LIC" registry value through WriteRegistry and
' ReadRegistry.
Imports Microsoft.Win32
Module modLicenseFunctions
    ''' <summary>
    ''' Calls the ANSI entry point; nSize is in/out, giving the buffer length on the way in and the
    ''' length the call needed or wrote on the way out.
    ''' </summary>
    Private Declare Function GetComputerName Lib "kernel32.dll" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    ''' <summary>
    ''' TestKey requires this at character 5 of the decoded first key group, and GenerateRequestCode
    ''' writes the same letter as a literal in that slot.
    ''' </summary>
    Private Const ProductValue As String = "D"
''' <summary>
''' One snapshot of machine facts; every string field is set to "" when its registry value is
''' missing, so later code can test emptiness with Trim.
''' </summary>
Private Structure CompInfo
    Dim CompNameAPI As String
    Dim CompNameReg As String
    Dim CompNameRegActive As String
    Dim ProcType As String
    Dim ProcSpeed As Integer
    Dim ProductKey As String
    Dim ProductID As String
    Dim NTProductID As String
End Structure

    Private Const ProductLicenseRegistryKey As String = "SOFTWARE\FenriZa\CodecControl\Reg"
    ''' <summary>
    ''' Shared by all the key routines; only GetComputerInfo writes it, so it must run before
    ''' GenerateTFString or any code that reads these fields.
    ''' </summary>
    Private MyComputer As CompInfo
    ''' <summary>
    ''' Reads a value read-only; on a missing key or any exception, Value is left exactly as the
    ''' caller passed it, which is why callers preset or test it afterwards.
    ''' </summary>
    Friend Sub ReadRegistry(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByRef Value As Object)
        'open the registry key requested
        Try
            Dim aKey As RegistryKey = ParentKey.OpenSubKey(SubKey, False)
            If aKey Is Nothing Then
                Throw New Exception("The registry key doesn't exist")
            End If
            Value = aKey.GetValue(ValueName)
        Catch aException As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Creates the subkey when it is absent, then sets the value; any exception, such as lacking
    ''' write rights to the local-machine hive, is caught and discarded, so the caller gets no
    ''' failure signal.
    ''' </summary>
    Friend Sub WriteRegistry(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByVal Value As Object)
        'open the registry key
        Try
            Dim aKey As RegistryKey = ParentKey.OpenSubKey(SubKey, True)
            If aKey Is Nothing Then
                aKey = ParentKey.CreateSubKey(SubKey)
            End If
            aKey.SetValue(ValueName, Value)
        Catch aException As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes every MyComputer field from the API and registry in turn; each registry read is
    ''' followed by a Nothing test that maps a missing value to "".
    ''' </summary>
    Private Sub GetComputerInfo()
        Dim i As Integer, lpcSize As Integer, c As String, a As Integer
        a = 0
        ' A one-character buffer is too small, so the first call fails and reports the needed size
        ' including the terminating null; the second call uses a buffer of that size.
        lpcSize = 1
        c = New String(" ", lpcSize)
        i = GetComputerName(c, lpcSize)
        c = New String(" ", lpcSize)
        i = GetComputerName(c, lpcSize)
        ' Drops the final character of the sized buffer, which holds the terminating null rather
        ' than part of the name.
        MyComputer.CompNameAPI = Left(c, Len(c) - 1)
        Dim ovalue As Object
        'Computer Name should be the same
        ReadRegistry(Registry.LocalMachine, "System\CurrentControlSet\Control\ComputerName\ComputerName", "ComputerName", ovalue)
        ' Only the computer-name read leaves ovalue unset beforehand; the later reads reset it to
        ' a new Object first.
        If ovalue <> Nothing Then
            MyComputer.CompNameReg = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.CompNameReg = ""
        End If
        'Computer Name Active
        ovalue = New Object
        ReadRegistry(Registry.LocalMachine, "System\CurrentControlSet\Control\ComputerName\ActiveComputerName", "ComputerName", ovalue)
        If ovalue <> Nothing Then
            MyComputer.CompNameRegActive = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.CompNameRegActive = ""
        End If
        'Processor Type
        ovalue = New Object
        ReadRegistry(Registry.LocalMachine, "Hardware\Description\System\CentralProcessor\0", "Identifier", ovalue)
        If ovalue <> Nothing Then
            MyComputer.ProcType = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.ProcType = ""
        End If
        'Processor Speed
        ovalue = New Object
        ' The processor speed is stored as a number, so the registry value goes through a String
        ' to an Integer.
        ReadRegistry(Registry.LocalMachine, "Hardware\Description\System\CentralProcessor\0", "~MHz", ovalue)
        If ovalue <> Nothing Then
            MyComputer.ProcSpeed = CInt(CType(ovalue, String)) 'convert the object to a string
        Else
            MyComputer.ProcSpeed = CInt("")
        End If
        'Product ID 98
        ovalue = New Object
        ReadRegistry(Registry.LocalMachine, "Software\Microsoft\Windows\CurrentVersion", "ProductID", ovalue)
        If ovalue <> Nothing Then
            MyComputer.ProductID = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.ProductID = ""
        End If
        'Product Key 98
        ovalue = New Object
        ReadRegistry(Registry.LocalMachine, "Software\Microsoft\Windows\CurrentVersion", "ProductKey", ovalue)
        If ovalue <> Nothing Then
            MyComputer.ProductKey = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.ProductKey = ""
        End If
        'Product ID NT/2000
        ovalue = New Object
        ReadRegistry(Registry.LocalMachine, "Software\Microsoft\Windows NT\CurrentVersion", "ProductID", ovalue)
        If ovalue <> Nothing Then
            MyComputer.NTProductID = CType(ovalue, String) 'convert the object to a string
        Else
            MyComputer.NTProductID = ""
        End If
    End Sub

    ''' <summary>
    ''' Decodes a 27-character key into four groups and checks each one against this machine's data
    ''' and against checksums carried in the key; it returns False at the first mismatch and True
    ''' only when every check passes.
    ''' </summary>
    Friend Function TestKey(ByRef theKey As String) As Boolean
        Dim checkamt As Short
        Dim restarr(5), encodeStr, restKey(5) As String
        Dim temp As String, temp2 As String, temp4 As String
        Dim xc1, xc2, temp3 As Short
        Dim keyAmts(5) As Short
        GetComputerInfo()

        ' Four six-character groups joined by three separators give 27 characters; any other
        ' length fails at once.
        If Len(theKey) <> 27 Then
            TestKey = False
            Exit Function
        End If

        ' Key groups are stored out of order: the first typed group checks the processor, the
        ' second the computer name, the third the product ID, and the fourth the flag group.
        restarr(3) = Mid(theKey, 1, 6)
        restarr(2) = Mid(theKey, 8, 6)
        restarr(4) = Mid(theKey, 15, 6)
        restarr(1) = Mid(theKey, 22, 6)

        ' Each group's first character stays undecoded and is used only as that group's checksum
        ' target.
        keyAmts(1) = Asc(Mid(restarr(1), 1, 1))
        keyAmts(2) = Asc(Mid(restarr(2), 1, 1))
        keyAmts(3) = Asc(Mid(restarr(3), 1, 1))
        keyAmts(4) = Asc(Mid(restarr(4), 1, 1))

        xc1 = 1
        Dim xc5 As Short
        ' Characters 2 to 6 of each group are mirrored through the alphabet, A becoming Z and Z
        ' becoming A; for example 'B' (66) gives 90-66=24 and then Chr(89), 'Y'.
        Do While xc1 <= 4
            For xc2 = 2 To 6
                xc5 = 90 - Asc(Mid(restarr(xc1), xc2, 1))
                restKey(xc1) = restKey(xc1) & Chr(65 + xc5)
            Next
            xc1 += 1
        Loop


        encodeStr = GenerateTFString()
        xc1 = 1
        ' Each of the first four decoded flag characters gives two decimal digits of its character
        ' code, and each digit's parity must match the matching T/F flag; for example 'T' is 84,
        ' so both 8 and 4 are even and satisfy two "T" flags.
        Do While xc1 <= 8
            Select Case xc1
                Case 1
                    checkamt = Val(Left(Trim(Str(Asc(Mid(restKey(1), 1, 1)))), 1))
                Case 2
                    checkamt = Val(Right(Trim(Str(Asc(Mid(restKey(1), 1, 1)))), 1))
                Case 3
                    checkamt = Val(Left(Trim(Str(Asc(Mid(restKey(1), 2, 1)))), 1))
                Case 4
                    checkamt = Val(Right(Trim(Str(Asc(Mid(restKey(1), 2, 1)))), 1))
                Case 5
                    checkamt = Val(Left(Trim(Str(Asc(Mid(restKey(1), 3, 1)))), 1))
                Case 6
                    checkamt = Val(Right(Trim(Str(Asc(Mid(restKey(1), 3, 1)))), 1))
                Case 7
                    checkamt = Val(Left(Trim(Str(Asc(Mid(restKey(1), 4, 1)))), 1))
                Case 8
                    checkamt = Val(Right(Trim(Str(Asc(Mid(restKey(1), 4, 1)))), 1))
            End Select
            If CompareTF(checkamt, Mid(encodeStr, xc1, 1)) = False Then
                TestKey = False
                Exit Function
            End If
            xc1 += 1
        Loop
        If Mid(restKey(1), 5, 1) <> ProductValue Then
            TestKey = False
            Exit Function
        End If
        ' Starting at 68, each "T" adds 5 and each "F" adds 10; for example, eight "T" flags give
        ' 108, which Rollover reduces to 82.
        checkamt = 68
        xc1 = 1
        Do While xc1 <= 8
            If Mid(encodeStr, xc1, 1) = "T" Then
                checkamt += 5
            Else
                checkamt += 10
            End If
            xc1 += 1
        Loop
        ' The rolled flag total plus the first decoded flag character, rolled again, must equal
        ' the raw first character of the group.
        checkamt = Rollover(checkamt) + Asc(Left(restKey(1), 1))

        If Rollover(checkamt) <> keyAmts(1) Then
            TestKey = False
            Exit Function
        End If

        ' The first present source among the API name, the registry name and the active name is
        ' used; if none is flagged, a fixed placeholder is used instead.
        If Mid(encodeStr, 1, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameAPI))
        ElseIf Mid(encodeStr, 2, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameReg))
        ElseIf Mid(encodeStr, 3, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameRegActive))
        Else
            temp2 = "COMPUNKNOWN"
        End If

        ' Values shorter than five characters are padded to exactly five, so the Right and Left
        ' calls below always have five characters; longer values are kept whole.
        Select Case Len(temp2)
            Case 0
                temp2 = "COMPUNKNOWN"
            Case 1
                temp2 = temp2 & "ZXYW"
            Case 2
                temp2 = temp2 & "XYW"
            Case 3
                temp2 = temp2 & "YW"
            Case 4
                temp2 = temp2 & "W"
        End Select
        temp = Right(temp2, 5)

        ' Odd positions gain 6 times the position and even positions lose it, and each result is
        ' wrapped into A to Z; for "PCXYW" this gives "VQPAA".
        For xc1 = 1 To 5
            Select Case xc1
                Case 1, 3, 5
                    temp4 = Mid(temp, xc1, 1)
                    temp3 = Asc(temp4) + (6 * xc1)
                    temp4 = Chr(Rollover(temp3))
                    Mid(temp, xc1, 1) = temp4
                Case 2, 4
                    temp4 = Mid(temp, xc1, 1)
                    temp3 = Asc(temp4) - (6 * xc1)
                    temp4 = Chr(Rollover(temp3))
                    Mid(temp, xc1, 1) = temp4
            End Select
        Next

        If Left(restKey(2), 5) <> temp Then
            TestKey = False
            Exit Function
        End If
        checkamt = 0
        ' The checksum sums the character codes of the whole padded value, not only the five
        ' characters compared above.
        For xc1 = 1 To Len(temp2)
            temp = UCase(temp2)
            checkamt = checkamt + Asc(Mid(temp, xc1, 1))
        Next
        temp3 = checkamt + Asc(Left(restKey(2), 1))

        ' The sum plus the first decoded character of the group, wrapped into A to Z, must equal
        ' that group's raw first character.
        If Rollover(temp3) <> keyAmts(2) Then
            TestKey = False
            Exit Function
        End If

        'Now we do proc
        temp2 = Trim(UCase(MyComputer.ProcType))
        ' Same padding as for the computer name; since temp2 is already trimmed, its length equals
        ' this one.
        Select Case Len(Trim(MyComputer.ProcType))
            Case 0
                temp2 = "COMPUNKNOWN"
            Case 1
                temp2 = temp2 & "ZXYW"
            Case 2
                temp2 = temp2 & "XYW"
            Case 3
                temp2 = temp2 & "YW"
            Case 4
                temp2 = temp2 & "W"
        End Select
        ' For the processor, the first two and the last three characters are compared instead of
        ' only the tail.
        temp = Left(temp2, 2) & Right(temp2, 3)

        For xc1 = 1 To 5
            Select Case xc1
                Case 1, 3, 5
                    temp4 = Mid(temp, xc1, 1)
                    temp3 = Asc(temp4) + (6 * xc1)
                    temp4 = Chr(Rollover(temp3))
                    Mid(temp, xc1, 1) = temp4
                Case 2, 4
                    temp4 = Mid(temp, xc1, 1)
                    temp3 = Asc(temp4) - (6 * xc1)
                    temp4 = Chr(Rollover(temp3))
                    Mid(temp, xc1, 1) = temp4
            End Select
        Next

        If Left(restKey(3), 5) <> temp Then
            TestKey = False
            Exit Function
        End If
        checkamt = 0
        For xc1 = 1 To Len(temp2)
            temp = UCase(temp2)
            checkamt = checkamt + Asc(Mid(temp, xc1, 1))
        Next
        temp3 = checkamt + Asc(Left(restKey(3), 1))

        If Rollover(temp3) <> keyAmts(3) Then
            TestKey = False
            Exit Function
        End If

        ' Flag positions 6 to 8 choose the first present ID among the two product values and the
        ' NT product ID.
        If Mid(encodeStr, 6, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.ProductID))
        ElseIf Mid(encodeStr, 7, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.ProductKey))
        ElseIf Mid(encodeStr, 8, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.NTProductID))
        Else
            temp2 = "01573"
        End If

        Select Case Len(temp2)
            Case 0
                temp2 = "01573"
            Case 1
                temp2 = temp2 & "9876"
            Case 2
                temp2 = temp2 & "876"
            Case 3
                temp2 = temp2 & "76"
            Case 4
                temp2 = temp2 & "6"
        End Select
        temp = Left(temp2, 5)

        ' Each character is shifted up by 65 and wrapped, so digits and letters both become
        ' capital letters; for example '1' (49) gives 114, which wraps to 88, 'X'.
        For xc1 = 1 To 5
            temp4 = Mid(temp, xc1, 1)
            temp3 = Asc(temp4) + 65
            temp4 = Chr(Rollover(temp3))
            Mid(temp, xc1, 1) = temp4
        Next

        If Left(restKey(4), 5) <> temp Then
            TestKey = False
            Exit Function
        End If
        checkamt = 0
        For xc1 = 1 To Len(temp2)
            temp = UCase(temp2)
            checkamt = checkamt + Asc(Mid(temp, xc1, 1))
        Next

        temp3 = checkamt + Asc(Left(restKey(4), 1))

        If Rollover(temp3) <> keyAmts(4) Then
            TestKey = False
            Exit Function
        End If
        TestKey = True
    End Function

    ''' <summary>
    ''' Builds eight T/F letters in a fixed order, one per MyComputer field, where T means the field
    ''' is non-blank; the order is the same as in GenerateRequestCode.
    ''' </summary>
    Private Function GenerateTFString() As String
        Dim temp, result As String

        If Trim(MyComputer.CompNameAPI) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.CompNameReg) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.CompNameRegActive) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.ProcType) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        ' CStr of an Integer is never blank, so this position is "T" whenever the earlier
        ' conversion succeeded.
        If Trim(CStr(MyComputer.ProcSpeed)) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.ProductID) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.ProductKey) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If
        If Trim(MyComputer.NTProductID) <> "" Then
            result = result & "T"
        Else
            result = result & "F"
        End If

        GenerateTFString = result
    End Function

    ''' <summary>
    ''' Returns True when an even value meets "T" or an odd value meets anything else.
    ''' </summary>
    Private Function CompareTF(ByRef myValue As Short, ByRef myString As String) As Boolean
        If myString = "T" Then
            If myValue Mod 2 = 0 Then
                CompareTF = True
            Else
                CompareTF = False
            End If
        Else
            If myValue Mod 2 = 0 Then
                CompareTF = False
            Else
                CompareTF = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a 27-character code in the same four-group shape that TestKey reads, with groups in
    ''' flag, name, processor and product-ID order.
    ''' </summary>
    Friend Function GenerateRequestCode() As String
        GetComputerInfo()
        Dim restKey, temp, temp2, temp3, temp4 As String
        Dim xc1, xc2, amt1, amt2 As Short
        Dim encodeStr As String
        restKey = ""
        If Trim(MyComputer.CompNameAPI) <> "" Then
            encodeStr = encodeStr & "T"
            amt1 = 8
        Else
            encodeStr = encodeStr & "F"
            amt1 = 7
        End If
        If Trim(MyComputer.CompNameReg) <> "" Then
            encodeStr = encodeStr & "T"
            amt2 = 4
        Else
            encodeStr = encodeStr & "F"
            amt2 = 3
        End If
        ' Two flag digits form a two-digit character code; for example, both names present gives 8
        ' and 4, "84", which is 'T'; T flags always give even digits and F flags odd ones.
        restKey = restKey & Chr(Val(Trim(Str(amt1)) & Trim(Str(amt2))))
        If Trim(MyComputer.CompNameRegActive) <> "" Then
            encodeStr = encodeStr & "T"
            amt1 = 8
        Else
            encodeStr = encodeStr & "F"
            amt1 = 7
        End If
        If Trim(MyComputer.ProcType) <> "" Then
            encodeStr = encodeStr & "T"
            amt2 = 8
        Else
            encodeStr = encodeStr & "F"
            amt2 = 9
        End If
        restKey = restKey & Chr(Val(Trim(Str(amt1)) & Trim(Str(amt2))))
        If Trim(CStr(MyComputer.ProcSpeed)) <> "" Then
            encodeStr = encodeStr & "T"
            amt1 = 8
        Else
            encodeStr = encodeStr & "F"
            amt1 = 7
        End If
        If Trim(MyComputer.ProductID) <> "" Then
            encodeStr = encodeStr & "T"
            amt2 = 2
        Else
            encodeStr = encodeStr & "F"
            amt2 = 1
        End If
        restKey = restKey & Chr(Val(Trim(Str(amt1)) & Trim(Str(amt2))))

        If Trim(MyComputer.ProductKey) <> "" Then
            encodeStr = encodeStr & "T"
            amt1 = 8
        Else
            encodeStr = encodeStr & "F"
            amt1 = 7
        End If
        If Trim(MyComputer.NTProductID) <> "" Then
            encodeStr = encodeStr & "T"
            amt2 = 6
        Else
            encodeStr = encodeStr & "F"
            amt2 = 5
        End If
        restKey = restKey & Chr(Val(Trim(Str(amt1)) & Trim(Str(amt2))))
        ' Four flag characters plus this letter fill five slots, and the rolled flag total below
        ' completes the six-character group.
        restKey = restKey & "D"

        amt1 = 68
        Dim xc3 As Short
        xc3 = 1
        Do While xc3 <= 8
            If Mid(encodeStr, xc3, 1) = "T" Then
                amt1 += 5
            Else
                amt1 += 10
            End If
            xc3 += 1
        Loop
        ' Same flag total as in TestKey; for example, eight "F" flags give 148, which Rollover
        ' reduces to 70.
        amt1 = Rollover(amt1)
        restKey = restKey & Chr(amt1) & "-"

        If Mid(encodeStr, 1, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameAPI))
        ElseIf Mid(encodeStr, 2, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameReg))
        ElseIf Mid(encodeStr, 3, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.CompNameRegActive))
        Else
            temp2 = "COMPUNKNOWN"
        End If
        Select Case Len(temp2)
            Case 0
                temp2 = "COMPUNKNOWN"
            Case 1
                temp2 = temp2 & "ZXYW"
            Case 2
                temp2 = temp2 & "XYW"
            Case 3
                temp2 = temp2 & "YW"
            Case 4
                temp2 = temp2 & "W"
        End Select
        temp = Right(temp2, 5)

        Dim lookAtAsc, baseAsc As Short

        For xc1 = 1 To 5
            Select Case xc1
                Case 1, 3, 5
                    temp4 = Mid(temp, xc1, 1)
                    lookAtAsc = Asc(temp4) + (6 * xc1)
                    temp4 = Chr(Rollover(lookAtAsc))
                    Mid(temp, xc1, 1) = temp4
                Case 2, 4
                    temp4 = Mid(temp, xc1, 1)
                    lookAtAsc = Asc(temp4) - (6 * xc1)
                    temp4 = Chr(Rollover(lookAtAsc))
                    Mid(temp, xc1, 1) = temp4
            End Select
        Next

        baseAsc = 0
        For xc1 = 1 To Len(temp2)
            temp3 = UCase(temp2)
            baseAsc = baseAsc + Asc(Mid(temp3, xc1, 1))
        Next

        Dim chk As Short
        ' Here the group checksum is the wrapped sum of the padded value alone, with no extra
        ' character added as in TestKey.
        chk = Rollover(baseAsc)

        ' Each middle group is five transformed characters, one checksum character and a
        ' separator.
        restKey = restKey & temp & Chr(chk) & "-"

        'Now we do proc
        temp2 = Trim(UCase(MyComputer.ProcType))
        Select Case Len(Trim(MyComputer.ProcType))
            Case 0
                temp2 = "COMPUNKNOWN"
            Case 1
                temp2 = temp2 & "ZXYW"
            Case 2
                temp2 = temp2 & "XYW"
            Case 3
                temp2 = temp2 & "YW"
            Case 4
                temp2 = temp2 & "W"
        End Select
        temp = Left(temp2, 2) & Right(temp2, 3)

        For xc1 = 1 To 5
            Select Case xc1
                Case 1, 3, 5
                    temp4 = Mid(temp, xc1, 1)
                    lookAtAsc = Asc(temp4) + (6 * xc1)
                    temp4 = Chr(Rollover(lookAtAsc))
                    Mid(temp, xc1, 1) = temp4
                Case 2, 4
                    temp4 = Mid(temp, xc1, 1)
                    lookAtAsc = Asc(temp4) - (6 * xc1)
                    temp4 = Chr(Rollover(lookAtAsc))
                    Mid(temp, xc1, 1) = temp4
            End Select
        Next
        baseAsc = 0
        For xc2 = 1 To Len(temp2)
            temp3 = UCase(temp2)
            baseAsc = baseAsc + Asc(Mid(temp3, xc2, 1))
        Next
        chk = Rollover(baseAsc)
        restKey = restKey & temp & Chr(chk) & "-"

        If Mid(encodeStr, 6, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.ProductID))
        ElseIf Mid(encodeStr, 7, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.ProductKey))
        ElseIf Mid(encodeStr, 8, 1) = "T" Then
            temp2 = Trim(UCase(MyComputer.NTProductID))
        Else
            temp2 = "01573"
        End If

        Select Case Len(temp2)
            Case 0
                temp2 = "01573"
            Case 1
                temp2 = temp2 & "9876"
            Case 2
                temp2 = temp2 & "876"
            Case 3
                temp2 = temp2 & "76"
            Case 4
                temp2 = temp2 & "6"
        End Select
        temp = Left(temp2, 5)

        For xc1 = 1 To 5
            temp4 = Mid(temp, xc1, 1)
            amt1 = Asc(temp4) + 65
            temp4 = Chr(Rollover(amt1))
            Mid(temp, xc1, 1) = temp4
        Next
        baseAsc = 0
        For xc1 = 1 To Len(temp2)
            temp4 = UCase(temp2)
            baseAsc = baseAsc + Asc(Mid(temp4, xc1, 1))
        Next
        ' The last group has no trailing separator, giving 7+7+7+6=27 characters.
        restKey = restKey & temp & Chr(Rollover(baseAsc))

        GenerateRequestCode = restKey
    End Function
    ''' <summary>
    ''' Wraps a value into the capital-letter range 65 to 90 by steps of 26; for example, 117
    ''' becomes 91 and then 65.
    ''' </summary>
    Private Function Rollover(ByRef theVar As Short) As Short
        Dim tempVar As Short
        tempVar = theVar
        Do While tempVar >= 91
            tempVar = tempVar - 26
        Loop
        Do While tempVar <= 64
            tempVar = tempVar + 26
        Loop
        Rollover = tempVar
    End Function
    ''' <summary>
    ''' Draws random values in the inclusive range theStart to theEnd until one is even when
    ''' toEncode is True, or odd when it is False, and returns it.
    ''' </summary>
    Private Function TFEncode(ByRef toEncode As Boolean, ByRef theStart As Short, ByRef theEnd As Short) As Short
        Dim tempVar As Short
        Dim gotIt As Boolean
        ' Reseeds from the system timer on each call, so repeated calls give different draws.
        Randomize()
        If toEncode = True Then
            Do While gotIt <> True
                tempVar = Int(((theEnd - theStart) + 1) * Rnd() + theStart)
                If tempVar = 0 Then gotIt = True
                If tempVar Mod 2 = 0 Then gotIt = True
            Loop
            TFEncode = tempVar
        Else
            Do While gotIt <> True
                tempVar = Int(((theEnd - theStart) + 1) * Rnd() + theStart)
                If tempVar = 1 Then gotIt = True
                If tempVar Mod 2 = 1 Then gotIt = True
            Loop
            TFEncode = tempVar
        End If
    End Function
    ''' <summary>
    ''' Returns the stored "LIC" value as a string, or "" when the key or value is absent.
    ''' </summary>
    Friend Function GetLicenseInfo() As String
        Dim tLicense As Object
        ReadRegistry(Registry.LocalMachine, ProductLicenseRegistryKey, "LIC", tLicense)
        If tLicense <> Nothing Then
            GetLicenseInfo = CStr(tLicense)
        Else
            GetLicenseInfo = ""
        End If
    End Function
    ''' <summary>
    ''' Saves the given text as the "LIC" value and creates the key when needed; write failures are
    ''' swallowed inside WriteRegistry.
    ''' </summary>
    Friend Function StoreLicense(ByRef TheStoreLicense As String) As Boolean
        WriteRegistry(Registry.LocalMachine, ProductLicenseRegistryKey, "LIC", TheStoreLicense)
    End Function
End Module
