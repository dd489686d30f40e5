''' <summary>
''' The main window: the simulated memory of the selected protocol on its panel, the pattern
''' switch, the log list, and the TCP listener that serves 1E frames on G_CLient1PortNo.
''' </summary>
Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Every control is placed on this panel, and its size becomes the window's client size and the
    ''' area that DoSetCenterForm centres.
    ''' </summary>
    Friend pnlMain As New Panel With {.Size = New Size(800, 560)}
    Friend WithEvents cmbProtocol As ComboBox
    Friend WithEvents chkAuto As CheckBox
    Friend WithEvents cmbDevRD As ComboBox
    Friend WithEvents txtStartRD As TextBox
    Friend WithEvents cmbDevWR As ComboBox
    Friend WithEvents txtStartWR As TextBox
    ''' <summary>
    ''' The arrays are declared with upper bounds 32 and 16 so that indexes 1 to 32 and 1 to 16
    ''' match the word numbers; index 0 of each is never created and stays Nothing.
    ''' </summary>
    Friend txtRD(32) As TextBox, txtWR(16) As TextBox
    Friend lstLog As ListBox
    Friend WithEvents tmrAuto As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Holds the number of the pattern last put on screen; enabling sets it to 0 so that the first
    ''' tick shows pattern 1.
    ''' </summary>
    Private Loc_AutoPnt As Integer

    Public Sub New()
        Text = "PLCSIM4NUMBERING"
        Controls.Add(pnlMain)
        DoAddCtl(Of Label)(10, 13, 70, "PROTOCOL")
        cmbProtocol = DoAddCtl(Of ComboBox)(90, 10, 80)
        chkAuto = DoAddCtl(Of CheckBox)(200, 10, 300, "AUTO UPDATE (AUTODATA.INI)")
        DoAddCtl(Of Label)(10, 48, 70, "READ")
        cmbDevRD = DoAddCtl(Of ComboBox)(90, 45, 220)
        txtStartRD = DoAddCtl(Of TextBox)(320, 45, 80)
        DoAddCtl(Of Label)(10, 198, 70, "WRITE")
        cmbDevWR = DoAddCtl(Of ComboBox)(90, 195, 220)
        txtStartWR = DoAddCtl(Of TextBox)(320, 195, 80)
        For i1 As Integer = 1 To 32
            ' Eight fields per row on a 95 px step and 28 px rows; for example, i1 = 10 gives
            ' column 1 (x = 105) and row 1 (y = 103).
            txtRD(i1) = DoAddCtl(Of TextBox)(10 + ((i1 - 1) Mod 8) * 95, 75 + ((i1 - 1) \ 8) * 28, 90)
            ' The Tag keeps the 1-based word number that txtRD_TextChanged uses to store the
            ' field's value in intPLCMEMRD_Data.
            txtRD(i1).Tag = i1
            AddHandler txtRD(i1).TextChanged, AddressOf txtRD_TextChanged
        Next i1
        For i1 As Integer = 1 To 16
            txtWR(i1) = DoAddCtl(Of TextBox)(10 + ((i1 - 1) Mod 8) * 95, 225 + ((i1 - 1) \ 8) * 28, 90)
            ' Write fields are only filled by DoShowWR from what a client wrote, so the user
            ' cannot edit them.
            txtWR(i1).ReadOnly = True
        Next i1
        lstLog = DoAddCtl(Of ListBox)(10, 290, 780)
        lstLog.Height = 260
        ' Items are added in array order from 1 up, so combo index k always matches array position
        ' k + 1, and the handlers below rely on that offset.
        For i1 As Integer = 1 To G_MelsecDevSHUBETUCnt
            cmbDevRD.Items.Add(G_MelsecDevSHUBETU(i1) & " " & G_MelsecDevName(i1))
            cmbDevWR.Items.Add(G_MelsecDevSHUBETU(i1) & " " & G_MelsecDevName(i1))
        Next i1
        cmbProtocol.Items.AddRange({"1E", "3E", "4E"})
        ' Setting a valid index here raises cmbProtocol_SelectedIndexChanged, which loads that
        ' protocol's entry into the fields before the window is shown.
        cmbProtocol.SelectedIndex = G_PROTOCOLSelect
        ClientSize = pnlMain.Size
        If G_WinMaximizeFlag = 1 Then DoSetCenterForm(Me, pnlMain)
    End Sub

    Private Function DoAddCtl(Of T As {Control, New})(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, Optional ByVal sText As String = "") As T
        Dim ctl As New T With {.Left = x, .Top = y, .Width = w, .Text = sText}
        ' T cannot be cast to ComboBox directly, so it goes through CObj; DropDownList limits the
        ' choice to the listed devices.
        If TypeOf ctl Is ComboBox Then CType(CObj(ctl), ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
        pnlMain.Controls.Add(ctl)
        Return ctl
    End Function

    ''' <summary>
    ''' Adds a line to the list, cut to G_MaxLine_Listbox lines; intLog above 0 also sends it to DoLog4Net.
    ''' </summary>
    Private Sub DoAddList(ByVal sMsg As String, Optional ByVal intLog As Integer = 0)
        lstLog.Items.Add(Now.ToString("HH:mm:ss ") & sMsg)
        ' A loop instead of a single removal, so a lowered G_MaxLine_Listbox shrinks the list at
        ' the next add; with a limit of 3, only the newest three lines remain.
        While lstLog.Items.Count > G_MaxLine_Listbox
            lstLog.Items.RemoveAt(0)
        End While
        lstLog.TopIndex = lstLog.Items.Count - 1
        If intLog > 0 Then DoLog4Net(intLog, sMsg)
    End Sub

    '-----< 画面：選択プロトコルのデバイス定義 >---------------------------
    Private Sub cmbProtocol_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProtocol.SelectedIndexChanged
        ' The entry is read below through G_PROTOCOLSelect, so the protocol is selected before
        ' anything is loaded.
        DoSelectMCProtocol(cmbProtocol.SelectedIndex)
        With G_DispDeviceDef(G_PROTOCOLSelect + 1)
            ' IndexOf gives the array position and the minus 1 turns it into the combo index:
            ' position 1 becomes item 0. Setting it also raises cmbDevRD_SelectedIndexChanged,
            ' which writes the same code back.
            cmbDevRD.SelectedIndex = Array.IndexOf(G_MelsecDevCode, .intDevCodeRD) - 1
            txtStartRD.Text = .intStartDevNoRD
            cmbDevWR.SelectedIndex = Array.IndexOf(G_MelsecDevCode, .intDevCodeWR) - 1
            txtStartWR.Text = .intStartDevNoWR
            For i1 As Integer = 1 To 32
                ' Each assignment raises txtRD_TextChanged, which stores Val of the text back, so
                ' the fields and the entry agree afterwards.
                txtRD(i1).Text = .intPLCMEMRD_Data(i1)
            Next i1
        End With
        DoShowWR()
    End Sub
    Private Sub DoShowWR()
        For i1 As Integer = 1 To 16
            txtWR(i1).Text = G_DispDeviceDef(G_PROTOCOLSelect + 1).intPLCMEMWR_Data(i1)
        Next i1
    End Sub
    Private Sub cmbDevRD_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDevRD.SelectedIndexChanged
        ' Adds 1 to turn the combo index back into the G_MelsecDevCode position, the reverse of
        ' the mapping used when loading.
        G_DispDeviceDef(G_PROTOCOLSelect + 1).intDevCodeRD = G_MelsecDevCode(cmbDevRD.SelectedIndex + 1)
    End Sub
    Private Sub cmbDevWR_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDevWR.SelectedIndexChanged
        G_DispDeviceDef(G_PROTOCOLSelect + 1).intDevCodeWR = G_MelsecDevCode(cmbDevWR.SelectedIndex + 1)
    End Sub
    Private Sub txtStartRD_TextChanged(sender As Object, e As EventArgs) Handles txtStartRD.TextChanged
        ' Val reads the leading number and gives 0 for text that is not a number: "abc" stores 0
        ' and "12x" stores 12.
        G_DispDeviceDef(G_PROTOCOLSelect + 1).intStartDevNoRD = Val(txtStartRD.Text)
    End Sub
    Private Sub txtStartWR_TextChanged(sender As Object, e As EventArgs) Handles txtStartWR.TextChanged
        G_DispDeviceDef(G_PROTOCOLSelect + 1).intStartDevNoWR = Val(txtStartWR.Text)
    End Sub
    Private Sub txtRD_TextChanged(sender As Object, e As EventArgs)
        ' sender is late-bound here, and Tag (1 to 32) selects the read word that this field
        ' feeds.
        G_DispDeviceDef(G_PROTOCOLSelect + 1).intPLCMEMRD_Data(sender.Tag) = Val(sender.Text)
    End Sub

    '-----< 自動更新 >---------------------------------------------------
    Private Sub chkAuto_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuto.CheckedChanged
        ' Stopping and clearing the flag first means that unchecking, or a failed load, always
        ' leaves auto update off.
        tmrAuto.Stop()
        G_DataAutoUpdateFlg = 0
        If Not chkAuto.Checked Then Return
        If DoReadAutoUpdateData(G_MyPath & "\AUTODATA.INI") = -1 Then
            DoAddList("AUTODATA.INI: no pattern (DATA001)")
            ' Unchecking re-enters this handler, which only stops the timer and returns.
            chkAuto.Checked = False
            Return
        End If
        G_DataAutoUpdateFlg = 1
        Loc_AutoPnt = 0
        ' The interval is converted from seconds to milliseconds; for example, 60 gives 60000.
        tmrAuto.Interval = G_AutoData_Interval * 1000
        tmrAuto.Start()
    End Sub
    ''' <summary>
    ''' The next pattern (1 to G_AutoDataCnt, then 1 again) becomes the read words through their fields.
    ''' </summary>
    Friend Sub tmrAuto_Tick(sender As Object, e As EventArgs) Handles tmrAuto.Tick
        Loc_AutoPnt += 1
        If Loc_AutoPnt > G_AutoDataCnt Then Loc_AutoPnt = 1
        For i1 As Integer = 1 To GC_AUTODATA_NUMREG
            ' Only the first GC_AUTODATA_NUMREG fields change, and each assignment goes through
            ' txtRD_TextChanged into the words served to clients.
            txtRD(i1).Text = G_AutoData(Loc_AutoPnt, i1)
        Next i1
    End Sub

    '-----< TCP サーバー：1E フレーム >------------------------------------
    ''' <summary>
    ''' One client at a time; when it goes away the next is accepted.
    ''' </summary>
    Private Async Sub FrmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Dim listener As New TcpListener(IPAddress.Any, G_CLient1PortNo)
            listener.Start()
            DoAddList("LISTEN " & G_CLient1PortNo, GT_Log4Net.InfoLog)
            ' The loop ends only by exception. Because Load is Async Sub, the form finishes
            ' loading at the first Await, and the accept loop continues on the UI thread's
            ' context.
            Do
                Using client As TcpClient = Await listener.AcceptTcpClientAsync()
                    Await DoServeClient(client)
                End Using
            Loop
        Catch ex As Exception
            ' After this catch nothing listens again until the program restarts.
            DoAddList("LISTEN ERROR " & ex.Message, GT_Log4Net.ErrorLog)
        End Try
    End Sub
    Private Async Function DoServeClient(ByVal client As TcpClient) As Task
        Dim sPeer As String = client.Client.RemoteEndPoint.ToString, intLen As Integer, bytAns As Byte()
        DoAddList("CONNECT " & sPeer, GT_Log4Net.InfoLog)
        ' Clears the gathered bytes at connect as well as after each judged frame, so bytes from
        ' an earlier client are never joined to a new frame.
        DoMelsecDataClear()
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                ' Each read appends at Loc_bytPLCdataLen in the space left, so a frame that
                ' arrives in several pieces is gathered before it is judged.
                intLen = Await stream.ReadAsync(Loc_bytPLCdata, Loc_bytPLCdataLen, Loc_bytPLCdata.Length - Loc_bytPLCdataLen)
                ' A read of 0 bytes means the peer closed the connection.
                If intLen = 0 Then Exit Do
                Loc_bytPLCdataLen += intLen
                bytAns = DoTake1EFrame()
                ' An incomplete or dropped frame yields an empty answer, and nothing is written.
                If bytAns.Length > 0 Then Await stream.WriteAsync(bytAns, 0, bytAns.Length)
            Loop
        Catch ex As IOException
            DoAddList("ERROR " & sPeer & " " & ex.Message, GT_Log4Net.ErrorLog)
        End Try
        DoAddList("DISCONNECT " & sPeer, GT_Log4Net.InfoLog)
    End Function
    ''' <summary>
    ''' Judges the bytes gathered in Loc_bytPLCdata with DoCheckIf1E: an incomplete frame waits, a bad one
    ''' is dropped unanswered, a complete one gets DoAnalyze1E's answer as bytes; then the buffer is cleared.
    ''' </summary>
    Private Function DoTake1EFrame() As Byte()
        Dim intRet As Integer, sRecv As String, sAns As String = ""
        intRet = DoCheckIf1E(Loc_bytPLCdata, Loc_bytPLCdataLen)
        ' Returns before the clear, so the partial bytes stay for the next ReadAsync to extend.
        If intRet = -1 Then Return New Byte() {}
        sRecv = BitConverter.ToString(Loc_bytPLCdata, 0, Loc_bytPLCdataLen)
        If intRet = -99 Then
            DoAddList("RECV NG " & sRecv, GT_Log4Net.WarnLog)
        Else
            sAns = DoAnalyze1E(Loc_bytPLCdata, Loc_bytPLCdataLen)
            DoAddList("RECV " & sRecv)
            DoAddList("SEND " & sAns)
            ' Refreshes the write fields with any words the frame wrote.
            DoShowWR()
        End If
        DoMelsecDataClear()
        ' The answer is hex text with two characters per byte, so "8300" gives {&H83, 0}; a
        ' dropped frame leaves sAns empty, which gives an empty array.
        Dim bytAns(sAns.Length \ 2 - 1) As Byte
        For i1 As Integer = 0 To bytAns.Length - 1
            bytAns(i1) = DoRetHexVal(sAns.Substring(i1 * 2, 2))
        Next i1
        Return bytAns
    End Function
End Class
