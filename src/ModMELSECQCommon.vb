''' <summary>
''' Simulates PLC memory for MC protocol frames and builds request frames as hex strings for the 1E,
''' 3E and 4E variants. DoInitMelsecProtocol must run first: it clears the receive buffer, fills the
''' 3E/4E device table, parses the 1E device lists and sizes each protocol's read and write windows.
''' G_PROTOCOLSelect, set through DoSelectMCProtocol, picks both the frame builder used by
''' DoMELSECQ_RetReadDCmd and the window entry G_DispDeviceDef(G_PROTOCOLSelect + 1) that
''' DoGetPLC1EMemory and DoSetPLC1EMemory serve. Binary values travel as hex text with little-endian
''' byte order, converted by the helpers at the end.
''' </summary>
Module ModMELSECQCommon
    ''' <summary>
    ''' Sequence number for 4E headers; InitMelsecCmd resets it to 0 and each DoRet4EFRAMEHEAD call
    ''' advances it.
    ''' </summary>
    Public G_4ESeqCnt As Integer
    Public Const GC_DeviceMaxCnt As Integer = 30   '30個
    ''' <summary>
    ''' These three arrays form the parallel 3E/4E device table, indexed 1 to G_DeviceCnt: the
    ''' lookup mark, the ASCII device code, and the one-byte binary code written as two hex digits.
    ''' Index 0 is unused.
    ''' </summary>
    Public G_DeviceMark(GC_DeviceMaxCnt) As String
    Public G_DeviceCodeASCII(GC_DeviceMaxCnt) As String
    Public G_DeviceCodeBinHex(GC_DeviceMaxCnt) As String
    ''' <summary>
    ''' Number of filled table entries; InitMelsecCmd sets it to 20.
    ''' </summary>
    Public G_DeviceCnt As Integer = 0
    Public Const GC_3E_HeaderLength As Integer = 11
    Public Const GC_MCPROTOCOL_1E As Integer = 0
    Public Const GC_MCPROTOCOL_3E As Integer = 1
    Public Const GC_MCPROTOCOL_4E As Integer = 2
    Public G_PROTOCOLSelect As Integer = GC_MCPROTOCOL_1E
    ''' <summary>
    ''' The simulated memory of one protocol: a 32-word read window and a 16-word write window,
    ''' each on a 1E device code (G_MelsecDevCode) from its start number; the data arrays are 1-based.
    ''' </summary>
    Public Structure GT_DispDeviceDef
        Dim intDevCodeRD As Integer
        Dim intStartDevNoRD As Integer
        Dim intPLCMEMRD_Data() As Integer
        Dim intDevCodeWR As Integer
        Dim intStartDevNoWR As Integer
        Dim intPLCMEMWR_Data() As Integer
    End Structure
    ''' <summary>
    ''' Elements 1 to 3 are used, one per protocol, indexed as G_PROTOCOLSelect + 1, so 1E maps to
    ''' 1, 3E to 2 and 4E to 3; element 0 is unused.
    ''' </summary>
    Public G_DispDeviceDef(3) As GT_DispDeviceDef
    '受信バッファ
    Public Loc_bytPLCdata(2049) As Byte
    Public Loc_bytPLCdataLen As Integer


    Public Sub DoInitMelsecProtocol()
        ' Calling this again resets the buffer, both device tables, the 1E count and all windows.
        DoMelsecDataClear()

        InitMelsecCmd()

        G_MelsecDevSHUBETUCnt = 0
        Dim j1 As Integer, k1 As Integer, l1 As Integer

        ' Each list keeps its own field pointer, so the three comma lists are walked in step and
        ' entry i of each describes the same device.
        j1 = 1 : k1 = 1 : l1 = 1
        For i1 As Integer = 1 To GC_MelsecDevSHUBETUMax
            G_MelsecDevSHUBETU(i1) = KspGetField(j1, LOCDEF_MELSECDevSHU)
            G_MelsecDevName(i1) = KspGetField(k1, LOCDEF_MELSECDevName)
            G_MelsecDevCode(i1) = Val(KspGetField(l1, LOCDEF_MELSECDevCode))
            ' The first empty mark ends parsing and is not counted.
            If G_MelsecDevSHUBETU(i1) = "" Then Exit For Else G_MelsecDevSHUBETUCnt += 1
        Next i1
        For i1 As Integer = 1 To 3
            With G_DispDeviceDef(i1)
                ' Every window starts on the default device code at address 0.
                .intDevCodeRD = G_MelsecDevCodeDefault : .intStartDevNoRD = 0
                .intDevCodeWR = G_MelsecDevCodeDefault : .intStartDevNoWR = 0
                ' ReDim to 32 and 16 gives 33 and 17 elements; element 0 is left unused so that
                ' the 1-based offsets computed in DoRetPLC1Word and DoSetPLC1Word fit. ReDim
                ' without Preserve also zeroes any earlier data.
                ReDim .intPLCMEMRD_Data(32), .intPLCMEMWR_Data(16)
            End With
        Next i1
    End Sub


    ''' <summary>
    ''' Three comma lists read by DoInitMelsecProtocol, 14 entries each, where position n in each
    ''' list describes the same device. The code list is parsed with Val, which accepts the &amp;H
    ''' prefix; the code for D equals G_MelsecDevCodeDefault.
    ''' </summary>
    Private LOCDEF_MELSECDevSHU As String = "X,Y,M,F,B,TN,TS,TC,CN,CS,CC,D,W,R"
    Private LOCDEF_MELSECDevName As String = "入力(BIT),出力(BIT),内部リレー(BIT),アナンシエタ(BIT),リンクリレー(BIT),タイマー" & _
        "現在値(WORD),タイマー接点(BIT),タイマーコイル(BIT),カウンタ現在値(WORD),カウンタ接点(BIT),カウンタコイル(BIT),データ" & _
        "レジスタ(WORD),リンクレジスタ(WORD),ファイルレジスタ(WORD)"
    Private LOCDEF_MELSECDevCode As String = "&H5820,&H5920,&H4D20,&H4620,&H4220,&H544E,&H5453,&H5443,&H434E,&H4353,&H4343,&H4420,&H5720,&H5220"
    '-------------------------- 外部定義 ---------------------------
    Public GC_MelsecDevSHUBETUMax As Integer = 30
    Public G_MelsecDevSHUBETU(GC_MelsecDevSHUBETUMax) As String
    Public G_MelsecDevName(GC_MelsecDevSHUBETUMax) As String
    Public G_MelsecDevCode(GC_MelsecDevSHUBETUMax) As Integer
    Public G_MelsecDevSHUBETUCnt As Integer = 0
    Public G_MelsecDevSHUBETUDefault As String = "D"
    Public G_MelsecDevCodeDefault As Integer = &H4420
    ''' <summary>
    ''' Padding source for the hex helpers, long enough to pad a value up to six digits.
    ''' </summary>
    Private Loc_sZERO As String = "000000"

    ''' <summary>
    ''' Any value other than the three protocol constants falls back to 1E.
    ''' </summary>
    Public Sub DoSelectMCProtocol(ByVal intMCProtocolSelect As Integer)
        G_PROTOCOLSelect = intMCProtocolSelect
        Select Case G_PROTOCOLSelect
            Case GC_MCPROTOCOL_1E
            Case GC_MCPROTOCOL_3E
            Case GC_MCPROTOCOL_4E
            Case Else
                G_PROTOCOLSelect = GC_MCPROTOCOL_1E
        End Select
    End Sub
    Public Sub InitMelsecCmd()
        G_4ESeqCnt = 0
        ' Every slot is blanked first, so entries past G_DeviceCnt hold empty strings.
        For i1 As Integer = 1 To GC_DeviceMaxCnt
            G_DeviceMark(i1) = ""
            G_DeviceCodeASCII(i1) = ""
            G_DeviceCodeBinHex(i1) = ""
        Next i1
        Dim ix As Integer
        ix = 1
        G_DeviceMark(ix) = "SM"
        G_DeviceCodeASCII(ix) = "SM"
        G_DeviceCodeBinHex(ix) = "91"
        ix += 1
        G_DeviceMark(ix) = "SD"
        G_DeviceCodeASCII(ix) = "SD"
        G_DeviceCodeBinHex(ix) = "A9"
        ix += 1
        G_DeviceMark(ix) = "X"
        ' ASCII codes are two characters long, so single-letter marks are padded with an asterisk.
        G_DeviceCodeASCII(ix) = "X*"
        G_DeviceCodeBinHex(ix) = "9C"
        ix += 1
        G_DeviceMark(ix) = "Y"
        G_DeviceCodeASCII(ix) = "Y*"
        G_DeviceCodeBinHex(ix) = "9D"
        ix += 1
        G_DeviceMark(ix) = "M"
        G_DeviceCodeASCII(ix) = "M*"
        G_DeviceCodeBinHex(ix) = "90"
        ix += 1
        G_DeviceMark(ix) = "L"
        G_DeviceCodeASCII(ix) = "L*"
        G_DeviceCodeBinHex(ix) = "92"
        ix += 1
        G_DeviceMark(ix) = "F"
        G_DeviceCodeASCII(ix) = "F*"
        G_DeviceCodeBinHex(ix) = "93"
        ix += 1
        G_DeviceMark(ix) = "V"
        G_DeviceCodeASCII(ix) = "V*"
        G_DeviceCodeBinHex(ix) = "94"
        ix += 1
        G_DeviceMark(ix) = "B"
        G_DeviceCodeASCII(ix) = "B*"
        G_DeviceCodeBinHex(ix) = "A0"
        ix += 1
        G_DeviceMark(ix) = "D"
        G_DeviceCodeASCII(ix) = "D*"
        G_DeviceCodeBinHex(ix) = "A8"
        ix += 1
        G_DeviceMark(ix) = "W"
        G_DeviceCodeASCII(ix) = "W*"
        G_DeviceCodeBinHex(ix) = "B0"
        ix += 1
        G_DeviceMark(ix) = "TS"
        G_DeviceCodeASCII(ix) = "TS"
        G_DeviceCodeBinHex(ix) = "C1"
        ix += 1
        G_DeviceMark(ix) = "TC"
        G_DeviceCodeASCII(ix) = "TC"
        G_DeviceCodeBinHex(ix) = "C0"
        ix += 1
        G_DeviceMark(ix) = "TN"
        G_DeviceCodeASCII(ix) = "TN"
        G_DeviceCodeBinHex(ix) = "C2"
        ix += 1
        G_DeviceMark(ix) = "STS"
        ' For the three ST marks the ASCII code differs from the mark (STS gives SS), so lookups
        ' must go by the mark.
        G_DeviceCodeASCII(ix) = "SS"
        G_DeviceCodeBinHex(ix) = "C7"
        ix += 1
        G_DeviceMark(ix) = "STC"
        G_DeviceCodeASCII(ix) = "SC"
        G_DeviceCodeBinHex(ix) = "C6"
        ix += 1
        G_DeviceMark(ix) = "STN"
        G_DeviceCodeASCII(ix) = "SN"
        G_DeviceCodeBinHex(ix) = "C8"
        ix += 1
        G_DeviceMark(ix) = "CS"
        G_DeviceCodeASCII(ix) = "CS"
        G_DeviceCodeBinHex(ix) = "C4"
        ix += 1
        G_DeviceMark(ix) = "CC"
        G_DeviceCodeASCII(ix) = "CC"
        G_DeviceCodeBinHex(ix) = "C3"
        ix += 1
        G_DeviceMark(ix) = "CN"
        G_DeviceCodeASCII(ix) = "CN"
        G_DeviceCodeBinHex(ix) = "C5"
        ' G_DeviceCnt is 20 here. Slot 21 is then blanked, and lookups stop at G_DeviceCnt.
        G_DeviceCnt = ix

        ix += 1
        G_DeviceMark(ix) = ""
        G_DeviceCodeASCII(ix) = ""
        G_DeviceCodeBinHex(ix) = ""

    End Sub
    Public Sub DoMelsecDataClear()
        Loc_bytPLCdataLen = 0
        For itmp As Integer = 0 To 2049
            Loc_bytPLCdata(itmp) = 0
        Next itmp
    End Sub
    ''' <summary>
    ''' Serves one word from the active protocol's 32-word read window as four hex characters in
    ''' little-endian byte order. Another device code, or an address outside start to start+31,
    ''' gives 0000. Example: with start 100, address 105 reads element 6, and a value of 1234 hex
    ''' returns 3412.
    ''' </summary>
    Private Function DoRetPLC1Word(ByVal iDevCode As Integer, ByVal iAddr As Integer) As String
        Dim sRET As String

        sRET = ""
        With G_DispDeviceDef(G_PROTOCOLSelect + 1)
            If iDevCode = .intDevCodeRD Then
                If iAddr < .intStartDevNoRD Or iAddr >= .intStartDevNoRD + 32 Then
                    sRET = "0000"
                Else
                    sRET = DoRetHex4LittleEndian(.intPLCMEMRD_Data(iAddr - .intStartDevNoRD + 1))
                End If
            Else
                sRET = "0000"
            End If
        End With

        '---------------------------------------------------
        DoRetPLC1Word = sRET
        '---------------------------------------------------
    End Function

    ''' <summary>
    ''' Stores one word in the 16-word write window when the device code matches and the address
    ''' lies in start to start+15; anything else is dropped without notice. Example: with start 200,
    ''' address 215 writes element 16 and address 216 is ignored.
    ''' </summary>
    Private Sub DoSetPLC1Word(ByVal iDevCode As Integer, ByVal iAddr As Integer, ByVal iData As Integer)
        With G_DispDeviceDef(G_PROTOCOLSelect + 1)
            If iDevCode = .intDevCodeWR Then
                If iAddr < .intStartDevNoWR Or iAddr >= .intStartDevNoWR + 16 Then
                Else
                    .intPLCMEMWR_Data(iAddr - .intStartDevNoWR + 1) = iData
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' Answers a 1E batch read: the start address comes from the three bytes at offset 4, the
    ''' device code from offset 8 and the word count from offset 10, all little-endian. One
    ''' four-character word per address is then appended to the reply.
    ''' </summary>
    Public Function DoGetPLC1EMemory(ByRef bytReceiveBuffer As Byte(), ByVal intLen As Integer) As String
        '※戻りは   8100 + 読み込み桁数分(4バイト) + リターンデータ
        Dim loc_adr As Integer, loc_devCode As Integer, i1 As Integer, loc_len As Integer, adrPnt As Integer, sWdat As String
        loc_adr = 0 : loc_devCode = 0
        loc_len = 0
        sWdat = ""
        '----------------------------------------------------------------------------
        adrPnt = 4
        loc_adr = DoRet3ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)   '先頭アドレス
        adrPnt = 8
        loc_devCode = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)  'デバイスコード
        adrPnt = 10
        loc_len = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)  '読込桁数
        ' The count is capped at 800 words, which is at most 3200 hex characters in the reply
        ' body.
        If loc_len > 800 Then loc_len = 800
        For i1 = 1 To loc_len
            sWdat += DoRetPLC1Word(loc_devCode, loc_adr + i1 - 1)
        Next i1
        '--------------------------------------------
        DoGetPLC1EMemory = sWdat
        '--------------------------------------------
    End Function

    ''' <summary>
    ''' Applies a 1E batch write with the same header layout as DoGetPLC1EMemory; the data words
    ''' follow from offset 12.
    ''' </summary>
    Public Sub DoSetPLC1EMemory(ByRef bytReceiveBuffer As Byte(), ByVal intLen As Integer)
        Dim loc_adr As Integer, loc_devCode As Integer, i1 As Integer, loc_len As Integer, loc_w As Integer, adrPnt As Integer
        loc_adr = 0 : loc_devCode = 0 : loc_w = 0
        loc_len = 0
        adrPnt = 4
        loc_adr = DoRet3ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)   '先頭アドレス
        adrPnt = 8
        loc_devCode = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)  'デバイスコード
        adrPnt = 10
        loc_len = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)  '読込桁数

        For i1 = 1 To loc_len
            ' Word i sits at bytes 12+2(i-1), so the third word is read from offsets 16 and 17.
            ' Offsets beyond the buffer give 0 through the reader's catch.
            adrPnt = 12 + (i1 - 1) * 2
            loc_w = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, adrPnt)
            DoSetPLC1Word(loc_devCode, loc_adr + i1 - 1, loc_w)
        Next i1
        '-----------------------------------------------------------
    End Sub


    Public Function DoMELSECQ_RetReadDCmd(ByVal sDeviceWord As String, ByVal iStartAdr As Integer, ByVal iNumWord As Integer) As String
        Dim sRet As String
        sRet = ""
        ' 3E and 4E share one body and differ only in the header that DoRetHEAD adds. Unknown
        ' selections use the 1E builder.
        Select Case G_PROTOCOLSelect
            Case GC_MCPROTOCOL_3E
                sRet = DoRetPLCComand_ReadDevice(sDeviceWord, iStartAdr, iNumWord)
            Case GC_MCPROTOCOL_4E
                sRet = DoRetPLCComand_ReadDevice(sDeviceWord, iStartAdr, iNumWord)
            Case GC_MCPROTOCOL_1E
                sRet = DoMELSECQ_1E_RetReadDCmd(sDeviceWord, iStartAdr, iNumWord)
            Case Else
                sRet = DoMELSECQ_1E_RetReadDCmd(sDeviceWord, iStartAdr, iNumWord)
        End Select
        Return sRet
    End Function

    Public Function DoRetHEAD() As String
        Dim sRET As String
        sRET = ""
        Select Case G_PROTOCOLSelect
            Case GC_MCPROTOCOL_3E
                sRET = DoRet3EFRAMEHEAD()
            Case GC_MCPROTOCOL_4E
                sRET = DoRet4EFRAMEHEAD()
            ' 1E frames have no header here, so the result stays empty.
            Case GC_MCPROTOCOL_1E
        End Select
        Return sRET
    End Function

    ''' <summary>
    ''' 3E/4E binary batch word read (command 0401) after DoRetHEAD: network 00, PC FF, I/O 03FF,
    ''' station 00, 12 bytes following, timer 0010.
    ''' </summary>
    Public Function DoRetPLCComand_ReadDevice(ByVal sDeviceWord As String, ByVal iStartAdr As Integer, ByVal iNumWord As Integer) As String
        ' Example for D, 100, 10 under 3E: 5000 00 FF FF03 00 0C00 1000 0104 0000 640000 A8 0A00.
        ' The length 0C00 covers the timer, command, subcommand, 3-byte address, 1-byte code and
        ' 2-byte count, 2+2+2+3+1+2 = 12. An unknown mark leaves the code byte out.
        Return DoRetHEAD() & "00" & "FF" & "FF03" & "00" & "0C00" & "1000" & "0104" & "0000" & DoRetBINMODEPLCAdr_ByInt(iStartAdr) &
            DoRetPLCDeviceCode_BinHex(sDeviceWord) & DoRetBINMODEPLCDATA_1WORD_ByInt(iNumWord)
    End Function

    Public Function DoRet3EFRAMEHEAD() As String
        Dim sRET As String
        sRET = "5000"
        Return sRET
    End Function
    Public Function DoRet4EFRAMEHEAD() As String
        Dim sRET As String, sSEQ As String
        G_4ESeqCnt += 1
        ' The counter wraps after 9999 back to 0. The first call after InitMelsecCmd therefore
        ' sends 1, and the call after the one that sent 9999 sends 0.
        If G_4ESeqCnt < 1 Or G_4ESeqCnt > 9999 Then G_4ESeqCnt = 0
        sSEQ = DoRetHex4BigEndian(G_4ESeqCnt)
        ' Sequence 1 becomes 0001, which is byte-swapped to 0100, giving 5400 0100 0000.
        sRET = "5400" & DoRetBINMODEPLCDATA_1WORD(sSEQ) & "0000"
        Return sRET
    End Function

    Public Function DoRetPLCDeviceCode_BinHex(ByVal sKIGOU As String) As String
        Dim sRET As String, i1 As Integer
        sRET = ""
        If sKIGOU.Trim = "" Then Return ""
        For i1 = 1 To G_DeviceCnt
            ' The match is exact and case-sensitive; an unmatched or blank mark returns an empty
            ' string.
            If sKIGOU = G_DeviceMark(i1) Then
                sRET = G_DeviceCodeBinHex(i1)
                Exit For
            End If
        Next i1
        Return sRET
    End Function
    Public Function DoRetPLCDeviceCode_ASCII(ByVal sKIGOU As String) As String
        Dim sRET As String, i1 As Integer
        sRET = ""
        If sKIGOU.Trim = "" Then Return ""
        For i1 = 1 To G_DeviceCnt
            If sKIGOU = G_DeviceMark(i1) Then
                sRET = G_DeviceCodeASCII(i1)
                Exit For
            End If
        Next i1
        Return sRET
    End Function

    ''' <summary>
    ''' Reads two bytes, high byte first, so 12 34 gives 1234 hex. An index outside the buffer
    ''' returns 0 instead of throwing.
    ''' </summary>
    Public Function DoRet2ByteBinData_BigEndian(ByRef bytBuffer As Byte(), ByVal intPnt As Integer) As Integer
        Dim i1 As Integer
        Try
            i1 = bytBuffer(intPnt)
            i1 = (i1 << 8) Or bytBuffer(intPnt + 1)
        Catch ex As Exception
            i1 = 0
        End Try
        DoRet2ByteBinData_BigEndian = i1
    End Function
    ''' <summary>
    ''' Low byte first: bytes 34 12 at intPnt give 1234 hex.
    ''' </summary>
    Public Function DoRet2ByteBinData_LittleEndian(ByRef bytBuffer As Byte(), ByVal intPnt As Integer) As Integer
        Dim i1 As Integer
        Try
            i1 = bytBuffer(intPnt + 1)
            i1 = (i1 << 8) Or bytBuffer(intPnt)
        Catch ex As Exception
            i1 = 0
        End Try
        Return i1
    End Function
    ''' <summary>
    ''' Three bytes, low byte first: 64 00 00 gives 100.
    ''' </summary>
    Public Function DoRet3ByteBinData_LittleEndian(ByRef bytBuffer As Byte(), ByVal intPnt As Integer) As Integer
        Dim i1 As Integer
        Try
            i1 = bytBuffer(intPnt + 2)
            i1 = (i1 << 8) Or bytBuffer(intPnt + 1)
            i1 = (i1 << 8) Or bytBuffer(intPnt)
        Catch ex As Exception
            i1 = 0
        End Try
        Return i1
    End Function

    ''' <summary>
    ''' X4 can yield more than four digits for values above FFFF or below zero (-1 gives FFFFFFFF),
    ''' so only the low 16 bits are kept before the bytes are swapped. For example, 1234 hex becomes
    ''' 3412.
    ''' </summary>
    Public Function DoRetHex4LittleEndian(ByVal intVal As Integer) As String
        Dim sRET As String
        sRET = intVal.ToString("X4")
        If sRET.Length > 4 Then
            sRET = sRET.Substring(sRET.Length - 4, 4)
        End If
        Return sRET.Substring(2, 2) & sRET.Substring(0, 2)
    End Function
    Public Function DoRetHex4BigEndian(ByVal intVal As Integer) As String
        Dim sRET As String
        sRET = intVal.ToString("X4")
        If sRET.Length > 4 Then
            sRET = sRET.Substring(sRET.Length - 4, 4)
        End If
        Return sRET
    End Function
    ''' <summary>
    ''' Left-pads a hex address to six digits, keeps the first six if it is longer, then reverses
    ''' the byte pairs: 64 becomes 000064 and then 640000.
    ''' </summary>
    Public Function DoRetBINMODEPLCAdr(ByVal sADRHex As String) As String
        Dim sRET As String
        If sADRHex.Length < 6 Then
            sADRHex = Loc_sZERO.Substring(0, 6 - sADRHex.Length) & sADRHex
        End If
        If sADRHex.Length > 6 Then
            sADRHex = sADRHex.Substring(0, 6)
        End If
        sRET = sADRHex.Substring(4, 2) & sADRHex.Substring(2, 2) & sADRHex.Substring(0, 2)
        Return sRET
    End Function
    Public Function DoRetBINMODEPLCAdr_ByInt(ByVal intAdr As Integer) As String
        Dim sADRHex As String, sRET As String
        sADRHex = intAdr.ToString("X")
        sRET = DoRetBINMODEPLCAdr(sADRHex)
        Return sRET
    End Function


    ''' <summary>
    ''' Same scheme for one word: A is padded to 000A and sent as 0A00.
    ''' </summary>
    Public Function DoRetBINMODEPLCDATA_1WORD(ByVal sHex1WORD As String) As String
        Dim sRET As String
        If sHex1WORD.Length < 4 Then
            sHex1WORD = Loc_sZERO.Substring(0, 4 - sHex1WORD.Length) & sHex1WORD
        End If
        If sHex1WORD.Length > 4 Then
            sHex1WORD = sHex1WORD.Substring(0, 4)
        End If
        sRET = sHex1WORD.Substring(2, 2) & sHex1WORD.Substring(0, 2)
        Return sRET
    End Function

    Public Function DoRetBINMODEPLCDATA_1WORD_ByInt(ByVal intVAL As Integer) As String
        Dim sHex1WORD As String, sRET As String
        sHex1WORD = intVAL.ToString("X")
        sRET = DoRetBINMODEPLCDATA_1WORD(sHex1WORD)
        Return sRET
    End Function

    ''' <summary>
    ''' Inverse of DoRetBINMODEPLCDATA_1WORD: 3412 gives 1234 hex, which is 4660. Any length other
    ''' than four after trimming gives 0.
    ''' </summary>
    Public Function DoRetBINMODEPLCVAL_1WORD(ByVal sPLCHex As String) As Integer
        Dim sWK As String
        sPLCHex = sPLCHex.Trim
        If sPLCHex.Length <> 4 Then Return 0
        sWK = sPLCHex.Substring(2, 2) & sPLCHex.Substring(0, 2)
        Dim iRet As Integer
        iRet = DoRetHexVal(sWK)
        Return iRet
    End Function
    ''' <summary>
    ''' Reads the word that starts at character intPnt of a longer hex string, so 81003412 at 4
    ''' gives 4660. Fewer than four characters from intPnt give 0.
    ''' </summary>
    Public Function DoRetBINMODEPLCVAL_1WORDSUB(ByVal sPLCHexAll As String, ByVal intPnt As Integer) As Integer
        Dim sWK As String, isLen As Integer
        isLen = sPLCHexAll.Length
        If isLen < intPnt Then Return 0
        If isLen - intPnt < 4 Then Return 0
        sWK = sPLCHexAll.Substring(intPnt + 2, 2) & sPLCHexAll.Substring(intPnt, 2)
        Dim iRet As Integer
        iRet = DoRetHexVal(sWK)
        Return iRet
    End Function
    Public Function DoRetHexVal(ByVal sHex As String) As Integer
        Dim iRet As Integer
        iRet = Val("&H" & sHex)
        ' Val can return a negative number for a four-digit word at or above 8000 hex; adding
        ' 65536 maps it into 0 to 65535, so FFFF gives 65535.
        If iRet < 0 Then iRet = 65536 + iRet
        Return iRet
    End Function

End Module
