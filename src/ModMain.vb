''' <summary>
''' Starts the application: Main loads the path, logging and SYSTEM.INI settings, initialises the
''' protocol tables and the pattern store, then runs FrmMain. The module also holds shared settings
''' and a helper that stretches a form across the primary screen and places a panel inside it.
''' </summary>
Module ModMain
    Public Const GC_MAX_QUEUE As Integer = 1000
    Public Const GC_MAXLINE_LISTBOX As Integer = 1000
    Public G_SyncMode As Integer = 0
    Public G_CLient1PortNo As Integer = 5010

    Public G_PosX_Adjust As Integer = 10
    Public G_PosY_Adjust As Integer = 10
    Public G_NumberMateSTEPValPattern As Integer = 1
    Public G_NumberMateStatusLED As Integer = 2

    '外部データ格納定数定義
    '--------------------- 2015/12/16 ------------------------------
    '------------------------< 共通定数 > -------------------------
    Public Const GC_DEF_SERVERIP As String = "localhost"
    Public G_MyPath As String
    Public G_Debug As Integer
    Public G_WinMaximizeFlag As Integer
    Public G_MaxLine_Listbox As Integer
    Public Sub Main()
        Init()
        DoLog4Net(9, "")
        DoInitMelsecProtocol()
        DoInitAutoData()
        Application.Run(New FrmMain)
    End Sub
    Public Sub Init()
        ' G_MyPath must be set first because InitDefault builds the SYSTEM.INI path from it.
        G_MyPath = KSPMyAppDir()
        KSPLoggingInit()
        InitDefault()
    End Sub
    Public Sub InitDefault()
        Dim sSEC As String, sINIFILE As String
        sINIFILE = G_MyPath & "\SYSTEM.INI"
        sSEC = "SYSTEM"
        G_MyLOGLevelNow = Val(KSPDoGetIniString(sSEC, "LogLevel", "5", sINIFILE))
        G_WinMaximizeFlag = Val(KSPDoGetIniString(sSEC, "DISPMAX", "1", sINIFILE))
        G_MaxLine_Listbox = Val(KSPDoGetIniString(sSEC, "MAXLINE_LISTBOX", GC_MAXLINE_LISTBOX.ToString, sINIFILE))
        ' The listbox line limit is clamped to 100 through 10000, so 50 becomes 100 and 20000
        ' becomes 10000.
        If G_MaxLine_Listbox < 100 Then G_MaxLine_Listbox = 100
        If G_MaxLine_Listbox > 10000 Then G_MaxLine_Listbox = 10000

        sSEC = "TCP"
        sSEC = "DEBUG"
        G_Debug = Val(KSPDoGetIniString(sSEC, "DEBUG", "0", sINIFILE))
    End Sub
    Public Sub DoSetCenterForm(ByRef Fm As System.Windows.Forms.Form, ByRef Pn As Panel)

        Fm.Top = G_PosY_Adjust
        Fm.Left = G_PosX_Adjust
        Fm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        ' The form keeps a 10-pixel margin against the primary screen size and starts at the
        ' configured offsets.
        Fm.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - 10
        Fm.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 10

        ' The panel is centred, then its Top is halved by integer division; a form height of 1070
        ' and a panel height of 400 give 335, then 167.
        Pn.Top = Convert.ToInt32((Fm.Height - Pn.Height) / 2)
        Pn.Left = Convert.ToInt32((Fm.Width - Pn.Width) / 2)
        Pn.Top \= 2
    End Sub
End Module
