''' <summary>
''' Holds up to 100 patterns of 32 integer words each, loaded from an INI file, plus a refresh
''' interval in seconds. DoInitAutoData zeroes the table and counters. DoReadAutoUpdateData then
''' fills rows from keys DATA001 onward in section DATA and sets G_AutoDataCnt to the number of rows
''' read.
''' </summary>
Module ModAutoData
    '応答メモリーデータ格納の場合のワードデータ数、データパターン数
    Public Const GC_AUTODATA_NUMREG As Integer = 32
    Public Const GC_AUTODATA_NUMDAT As Integer = 100
    Public G_AutoData_Interval As Integer = 0
    ''' <summary>
    ''' Rows 1 to 100 and columns 1 to 32 are used and index 0 is never touched.
    ''' </summary>
    Public G_AutoData(GC_AUTODATA_NUMDAT, GC_AUTODATA_NUMREG) As Integer
    Public G_AutoDataCnt As Integer = 0
    Public G_DataAutoUpdateFlg As Integer = 0
    Public Sub DoInitAutoData()
        Dim i1 As Integer, j1 As Integer
        G_AutoData_Interval = 0
        G_AutoDataCnt = 0
        For i1 = 1 To GC_AUTODATA_NUMDAT
            For j1 = 1 To GC_AUTODATA_NUMREG
                G_AutoData(i1, j1) = 0
            Next j1
        Next i1
    End Sub
    Public Function DoReadAutoUpdateData(ByVal sAUTODATAFILE As String) As Integer
        Dim sFILEPATH As String, sSEC As String, sKEY As String, siString As String
        Dim i1 As Integer, j1 As Integer, Loc_Cnt As Integer, Loc_pnt As Integer
        sFILEPATH = sAUTODATAFILE
        Loc_Cnt = 0
        G_AutoDataCnt = 0
        sSEC = "DATA"
        '-----< 更新タイミング >---------------------------------------------
        G_AutoData_Interval = Val(KSPDoGetIniString(sSEC, "INTERVALSEC", G_AutoData_Interval.ToString, sFILEPATH))
        If G_AutoData_Interval < 1 Then
            G_AutoData_Interval = 60
        End If
        '-----< データファイル読込 >------------------------------------------
        For i1 = 1 To GC_AUTODATA_NUMDAT
            ' Keys are zero-padded to three digits, so row 7 reads DATA007. The first missing or
            ' empty key ends loading, so rows after a gap are never read and rows past the new
            ' count keep their earlier contents.
            sKEY = "DATA" & i1.ToString("000")
            siString = KSPDoGetIniString(sSEC, sKEY, "", sFILEPATH)
            If siString.Length < 1 Then
                Exit For
            Else
                Loc_Cnt = Loc_Cnt + 1
                ' The field position restarts at 1 for each row.
                Loc_pnt = 1
                '---------------------
                For j1 = 1 To GC_AUTODATA_NUMREG
                    G_AutoData(i1, j1) = Val(KspGetField(Loc_pnt, siString))
                Next j1
            End If
        Next i1
        If Loc_Cnt > 0 Then
            G_AutoDataCnt = Loc_Cnt
            DoReadAutoUpdateData = 0
            Exit Function
        End If
        ' -1 means no row was found, and G_AutoDataCnt stays 0.
        DoReadAutoUpdateData = (-1)
    End Function
End Module
