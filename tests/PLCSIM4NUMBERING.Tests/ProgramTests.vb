''' <summary>
''' Starts the program once through its Sub Main (window and listener included) and talks to it as
''' the numbering machine does, over TCP on 127.0.0.1.
''' </summary>
Public Class ProgramFixture
    ''' <summary>
    ''' Filled from the first open form once the listener accepts a connection, so the window exists
    ''' by then.
    ''' </summary>
    Public ReadOnly Form As FrmMain

    Public Sub New()
        ' Deleting the log first means the startup test sees only this run's "Program Started".
        File.Delete(Path.Combine(KSPMyAppDir(), "PLCSIM4NUMBERING.log"))
        ' The thread is a background thread so it ends with the test process, and it is STA
        ' because Windows Forms needs that apartment.
        Dim th As New Thread(AddressOf Main) With {.IsBackground = True}
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        ' Polls up to 100 times, 200 ms apart (about 20 s), until a connection succeeds; if none
        ' does, Form stays Nothing.
        For i1 As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", G_CLient1PortNo)
                End Using
                Form = Application.OpenForms(0)
                Exit For
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Next i1
    End Sub
End Class

Public Class ProgramTests
    Implements IClassFixture(Of ProgramFixture)
    Private ReadOnly frm As FrmMain

    Public Sub New(ByVal fixture As ProgramFixture)
        frm = fixture.Form
    End Sub

    Private Sub OnUI(ByVal act As Action)
        ' Invoke runs the action on the UI thread and rethrows any failing Assert inside it to the
        ' test.
        frm.Invoke(act)
    End Sub

    ''' <summary>Sends the hex parts one by one and returns the first intAnsLen bytes answered, as hex.</summary>
    Private Function DoExchange(ByVal intAnsLen As Integer, ParamArray sParts() As String) As String
        Dim bytAns(intAnsLen - 1) As Byte, intGot As Integer = 0
        Using client As New TcpClient("127.0.0.1", G_CLient1PortNo)
            Dim stream As NetworkStream = client.GetStream()
            stream.ReadTimeout = 5000
            For Each sPart As String In sParts
                ' Each pair of hex characters becomes one byte: "03FF" gives {3, 255}.
                Dim bytPart As Byte() = Enumerable.Range(0, sPart.Length \ 2).Select(Function(i) Convert.ToByte(sPart.Substring(i * 2, 2), 16)).ToArray()
                stream.Write(bytPart, 0, bytPart.Length)
                ' The pause makes each part arrive on its own, so the server has to gather split
                ' frames.
                Thread.Sleep(300)
            Next
            ' Read may return fewer bytes than asked, so the loop continues until intAnsLen bytes
            ' arrive; ReadTimeout makes a missing answer fail after 5 s.
            While intGot < intAnsLen
                intGot += stream.Read(bytAns, intGot, intAnsLen - intGot)
            End While
        End Using
        Return BitConverter.ToString(bytAns).Replace("-", "")
    End Function

    ''' <summary>Shows the 1E entry on the screen, so that its fields and the entry agree.</summary>
    Private Sub DoShow1E()
        OnUI(Sub()
                 ' Switching to 3E and back always raises SelectedIndexChanged, reloading the
                 ' fields from the 1E entry even when 1E was already selected.
                 frm.cmbProtocol.SelectedIndex = GC_MCPROTOCOL_3E
                 frm.cmbProtocol.SelectedIndex = GC_MCPROTOCOL_1E
             End Sub)
    End Sub

    <Fact>
    Public Sub Start_LogsProgramStartedListensAndCutsTheList()
        Assert.Contains("Program Started", File.ReadAllText(Path.Combine(KSPMyAppDir(), "PLCSIM4NUMBERING.log")))
        Dim intSave As Integer = G_MaxLine_Listbox
        ' With a limit of 3, the CONNECT, RECV, SEND and DISCONNECT lines of one exchange must
        ' leave exactly three. The old value is restored afterwards, but not in a Finally.
        G_MaxLine_Listbox = 3
        ' Eight bytes answer a three-word read: a two-byte header plus 3 × 2 bytes.
        DoExchange(8, DoMELSECQ_RetReadDCmd("D", 0, 3))
        OnUI(Sub() Assert.Equal(3, frm.lstLog.Items.Count))
        G_MaxLine_Listbox = intSave
    End Sub

    <Fact>
    Public Sub Read1E_AnswersTheReadWindowWholeOrSplit()
        OnUI(Sub()
                 With G_DispDeviceDef(GC_MCPROTOCOL_1E + 1)
                     .intDevCodeRD = G_MelsecDevCodeDefault : .intStartDevNoRD = 100
                     .intPLCMEMRD_Data(1) = 10 : .intPLCMEMRD_Data(2) = 20 : .intPLCMEMRD_Data(3) = 30
                 End With
             End Sub)
        Dim sRead As String = DoMELSECQ_RetReadDCmd("D", 100, 3)
        ' The 81 00 header follows, then each word low byte first: 10 → 0A00, 20 → 1400, 30 →
        ' 1E00.
        Assert.Equal("81000A0014001E00", DoExchange(8, sRead))
        ' The frame is split after 10 hex characters (5 bytes), and the answer must be the same.
        Assert.Equal("81000A0014001E00", DoExchange(8, sRead.Substring(0, 10), sRead.Substring(10)))
        ' A start of 300 lies outside the 100–102 window, and the test expects zeros for those
        ' words.
        Assert.Equal("8100000000000000", DoExchange(8, DoMELSECQ_RetReadDCmd("D", 300, 3)))
    End Sub

    <Fact>
    Public Sub Write1E_LandsInTheWriteWindowAndOnScreen()
        DoShow1E()
        OnUI(Sub() frm.txtStartWR.Text = "200")
        ' Start C8000000 is 200, the device is 2044 as the read builder gives for D, the count is
        ' 0200 (two words), and the values are 0700 and 0800 (7 and 8); 83 00 is the expected
        ' answer.
        Assert.Equal("8300", DoExchange(2, "03FF0A00C8000000204402000700" & "0800"))
        OnUI(Sub()
                 ' Skip(1) passes over the unused index 0.
                 Assert.Equal({7, 8}, G_DispDeviceDef(GC_MCPROTOCOL_1E + 1).intPLCMEMWR_Data.Skip(1).Take(2))
                 Assert.Equal("7", frm.txtWR(1).Text)
                 Assert.Equal("8", frm.txtWR(2).Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub BadFrame_IsDroppedUnansweredAndTheNextIsAnswered()
        ' The first frame starts with 55, so it is judged bad and dropped unanswered; the second,
        ' a one-word write of 9 at 200, must get the only 8300.
        Assert.Equal("8300", DoExchange(2, "55FF0A006400000020440300", "031BAB3573AF5AD503431B608A45"))
    End Sub

    <Fact>
    Public Sub Screen_SetsTheServedWordsPerProtocol()
        DoShow1E()
        ' Subtracting 1 maps the array position to the combo index, as the form does.
        Dim intD As Integer = Array.IndexOf(G_MelsecDevSHUBETU, "D") - 1
        OnUI(Sub()
                 frm.cmbDevRD.SelectedIndex = intD
                 frm.txtStartRD.Text = "100"
                 frm.txtRD(1).Text = "10" : frm.txtRD(2).Text = "20" : frm.txtRD(3).Text = "30"
             End Sub)
        Dim sRead As String = DoMELSECQ_RetReadDCmd("D", 100, 3)
        Assert.Equal("81000A0014001E00", DoExchange(8, sRead))
        ' Choosing the next device in the list makes the D read miss the window, so the test
        ' expects zeros.
        OnUI(Sub() frm.cmbDevRD.SelectedIndex = intD + 1)
        Assert.Equal("8100000000000000", DoExchange(8, sRead))
        OnUI(Sub()
                 ' Each protocol keeps its own entry: 3E shows its own zeros, and switching back
                 ' to 1E restores 100 and 10.
                 frm.cmbProtocol.SelectedIndex = GC_MCPROTOCOL_3E
                 Assert.Equal("0", frm.txtStartRD.Text)
                 Assert.Equal("0", frm.txtRD(1).Text)
                 frm.cmbProtocol.SelectedIndex = GC_MCPROTOCOL_1E
                 Assert.Equal("100", frm.txtStartRD.Text)
                 Assert.Equal("10", frm.txtRD(1).Text)
                 frm.txtStartRD.Text = "abc"
                 Assert.Equal(0, G_DispDeviceDef(GC_MCPROTOCOL_1E + 1).intStartDevNoRD)
             End Sub)
    End Sub

    <Fact>
    Public Sub AutoData_TicksServeThePatternsInTurn()
        Dim sSave As String = G_MyPath, sDir As String = Path.Combine(Path.GetTempPath(), "PLCSIM4NUMBERING.Tests")
        Directory.CreateDirectory(sDir)
        DoShow1E()
        Try
            ' With only DATA002 the load fails, so the box unchecks itself and the last log line
            ' names DATA001.
            File.WriteAllText(Path.Combine(sDir, "AUTODATA.INI"), "[DATA]" & vbLf & "DATA002=4,5,6" & vbLf)
            G_MyPath = sDir
            OnUI(Sub()
                     frm.chkAuto.Checked = True
                     Assert.False(frm.chkAuto.Checked)
                     Assert.Contains("DATA001", frm.lstLog.Items(frm.lstLog.Items.Count - 1).ToString)
                     frm.cmbDevRD.SelectedIndex = Array.IndexOf(G_MelsecDevSHUBETU, "D") - 1
                     frm.txtStartRD.Text = "0"
                 End Sub)
            File.WriteAllText(Path.Combine(sDir, "AUTODATA.INI"), "[DATA]" & vbLf & "INTERVALSEC=60" & vbLf & "DATA001=1,2,3" & vbLf & "DATA002=4,5,6" & vbLf)
            OnUI(Sub() frm.chkAuto.Checked = True)
            Assert.Equal(1, G_DataAutoUpdateFlg)
            ' With two patterns the ticks serve pattern 1, then 2, then 1 again: 1,2,3 → 0100 0200
            ' 0300.
            For Each sAns As String In {"8100010002000300", "8100040005000600", "8100010002000300"}
                ' Ticks are driven by calling tmrAuto_Tick directly instead of waiting for the
                ' timer.
                OnUI(Sub() frm.tmrAuto_Tick(Nothing, EventArgs.Empty))
                Assert.Equal(sAns, DoExchange(8, DoMELSECQ_RetReadDCmd("D", 0, 3)))
            Next
        Finally
            ' Unchecking in Finally stops the timer so that later tests see fixed words.
            OnUI(Sub() frm.chkAuto.Checked = False)
            G_MyPath = sSave
        End Try
    End Sub

    <Fact>
    Public Sub ReadCommand_BuildsThe1E3EAnd4EFrames()
        Try
            DoSelectMCProtocol(GC_MCPROTOCOL_1E)
            Assert.Equal("01FF0A0064000000" & "2044" & "0300", DoMELSECQ_RetReadDCmd("D", 100, 3))
            ' 4660 is &H1234, the word "3412" after the first four characters read low byte first;
            ' a string one character short gives 0.
            Assert.Equal({4660, 0}, {DoRetBINMODEPLCVAL_1WORDSUB("ABCD3412", 4), DoRetBINMODEPLCVAL_1WORDSUB("ABCD341", 4)})
            DoSelectMCProtocol(GC_MCPROTOCOL_3E)
            Assert.Equal("500000FFFF03000C00100001040000640000A80300", DoMELSECQ_RetReadDCmd("D", 100, 3))
            DoSelectMCProtocol(GC_MCPROTOCOL_4E)
            G_4ESeqCnt = 0
            ' After the count is reset to 0, the expected 4E frame carries 0100 as its serial
            ' part.
            Assert.Equal("5400" & "0100" & "0000" & "00FFFF03000C00100001040000640000A80300", DoMELSECQ_RetReadDCmd("D", 100, 3))
        Finally
            ' The protocol is global, so 1E is restored in Finally for the other tests.
            DoSelectMCProtocol(GC_MCPROTOCOL_1E)
        End Try
    End Sub

    <Fact>
    Public Sub InitDefault_ReadsSystemIniOrFallsBackToDefaults()
        Dim sSave As String = G_MyPath, sDir As String = Path.Combine(Path.GetTempPath(), "PLCSIM4NUMBERING.Ini")
        Directory.CreateDirectory(sDir)
        Try
            G_MyPath = sDir
            ' Checks a lowercase section name, spaces around the key and value, and a non-numeric
            ' MAXLINE_LISTBOX, which the test expects to give 100.
            File.WriteAllText(Path.Combine(sDir, "SYSTEM.INI"), "[system]" & vbLf & " loglevel = 3 " & vbLf & "MAXLINE_LISTBOX=abc" & vbLf & "[DEBUG]" & vbLf & "DEBUG=1" & vbLf)
            InitDefault()
            Assert.Equal({3, 1, 100, 1}, {G_MyLOGLevelNow, G_WinMaximizeFlag, G_MaxLine_Listbox, G_Debug})
            File.Delete(Path.Combine(sDir, "SYSTEM.INI"))
            InitDefault()
            ' With no SYSTEM.INI, the expected defaults are level 5, list limit 1000 and debug 0.
            Assert.Equal({5, 1, 1000, 0}, {G_MyLOGLevelNow, G_WinMaximizeFlag, G_MaxLine_Listbox, G_Debug})
        Finally
            G_MyPath = sSave
            ' Runs again after restoring G_MyPath, so the globals return to the program's own
            ' settings.
            InitDefault()
        End Try
    End Sub
End Class
