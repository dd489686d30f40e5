''' <summary>
''' Handles 1E frames against the device lists parsed by DoInitMelsecProtocol. Device marks are
''' mapped to 1E codes and back, with unknown values falling back to the default D entry.
''' DoCheckIf1E judges whether a received buffer holds a complete frame. DoAnalyze1E answers
''' subheader 1 reads and subheader 3 writes from the simulated memory. DoMELSECQ_1E_RetReadDCmd
''' builds a batch read request in the same layout that DoGetPLC1EMemory parses.
''' </summary>
Module ModMELSECQ_1E
    Public Function DoConvertDeviceWord2DeviceCodeMELSEC(ByVal sDeviceWord As String) As Integer
        Dim sWK As String, iRET As Integer
        sWK = sDeviceWord.Trim
        iRET = DoCheckDeviceWordMELSEC(sWK)
        ' Unknown or blank marks fall back to the default code instead of failing.
        If iRET = 0 Then iRET = G_MelsecDevCodeDefault
        DoConvertDeviceWord2DeviceCodeMELSEC = iRET
    End Function
    Public Function DoConvertDeviceCode2DeviceWordMELSEC(ByVal iDeviceCode As Integer) As String
        Dim sRET As String, i1 As Integer
        ' Unknown codes map back to the default mark D.
        sRET = G_MelsecDevSHUBETUDefault
        For i1 = 1 To G_MelsecDevSHUBETUCnt
            If iDeviceCode = G_MelsecDevCode(i1) Then
                sRET = G_MelsecDevSHUBETU(i1)
                Exit For
            End If
        Next
        DoConvertDeviceCode2DeviceWordMELSEC = sRET
    End Function
    Public Function DoCheckDeviceWordMELSEC(ByVal sDev As String) As Integer
        Dim i1 As Integer, iRET As Integer
        iRET = 0
        For i1 = 1 To G_MelsecDevSHUBETUCnt
            If sDev = G_MelsecDevSHUBETU(i1) Then
                iRET = G_MelsecDevCode(i1)
                Exit For
            End If
        Next
        DoCheckDeviceWordMELSEC = iRET
    End Function

    Public Function DoAnalyze1E(ByRef bytReceiveBuffer As Byte(), ByVal intLen As Integer) As String
        Dim sRet As String
        sRet = ""
        ' Byte 0 is the subheader. Any other value returns an empty string and changes nothing.
        Select Case bytReceiveBuffer(0)
            Case 1
                sRet = "8100" & DoGetPLC1EMemory(bytReceiveBuffer, intLen)
            Case 3
                DoSetPLC1EMemory(bytReceiveBuffer, intLen)
                sRet = "8300"
        End Select
        Return sRet
    End Function
    ''' <summary>
    ''' Returns 0 for a complete read request or reply, and 1 for a complete write request. It
    ''' returns -1 when more bytes are needed or the subheader is unsupported, and -99 for an
    ''' unknown subheader.
    ''' </summary>
    Public Function DoCheckIf1E(ByRef bytReceiveBuffer As Byte(), intLen As Integer) As Integer
        Dim intCKRet As Integer, bytCmd As Byte, loc_wordcnt As Integer, loc_CmdHeadLen As Integer, Adr As Integer
        intCKRet = 0
        loc_CmdHeadLen = 0
        bytCmd = bytReceiveBuffer(0)
        Select Case bytCmd
            Case 0
                Return -1
            Case 1
                loc_CmdHeadLen = 12
            Case 2
                Return -1
            Case 3
                loc_CmdHeadLen = 14
                ' Fourteen bytes are needed before the count at offset 10 can be read. The full
                ' write frame is then 12 header bytes plus two per word, so 5 words need 22 bytes.
                If loc_CmdHeadLen > intLen Then Return -1
                Adr = 10
                loc_wordcnt = DoRet2ByteBinData_LittleEndian(bytReceiveBuffer, Adr)
                '------------------------------------------------------------------------------------------
                loc_CmdHeadLen = 12 + loc_wordcnt * 2
            Case 4
                Return -1
            Case 5
                Return -1
            Case 6
                Return -1
            Case 7
                Return -1
            Case 8
                Return -1
            Case 9
                Return -1
            ' 129 and 131 are 81 and 83 hex, the reply subheaders that DoAnalyze1E produces.
            Case 129
                loc_CmdHeadLen = 4
            Case 131
                loc_CmdHeadLen = 2
            Case Else
                Return -99
        End Select

        If loc_CmdHeadLen > intLen Then
            intCKRet = -1
        Else
            intCKRet = 0
            If bytCmd = 3 Then intCKRet = 1
        End If
        DoCheckIf1E = intCKRet
    End Function
    Public Function DoMELSECQ_1E_RetReadDCmd(ByVal sDeviceWord As String, ByVal iStartAdr As Integer, ByVal iNumWord As Integer) As String
        Dim sRet As String, sAdr As String, sDevCode As String, sNumWord As String, iDevCode As Integer
        ' Example for D, 100, 10: 01FF0A00 + 640000 00 + 2044 + 0A00. The leading 01 is the read
        ' subheader that DoAnalyze1E dispatches on, and the extra 00 fills the fourth address
        ' byte.
        sAdr = DoRetBINMODEPLCAdr_ByInt(iStartAdr) & "00"
        sNumWord = DoRetBINMODEPLCDATA_1WORD_ByInt(iNumWord)
        iDevCode = DoConvertDeviceWord2DeviceCodeMELSEC(sDeviceWord)
        sDevCode = DoRetHex4LittleEndian(iDevCode)
        sRet = "01FF0A00" & sAdr & sDevCode & sNumWord
        Return sRet
    End Function
End Module
