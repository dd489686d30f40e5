Module ModKSP
    Public G_MyLOGLevelNow As Integer

    ''' <summary>
    ''' Reads key=value from [section] of an INI file; names are case-insensitive and the value is
    ''' trimmed. The default is returned when the file, the section or the key is missing.
    ''' </summary>
    Public Function KSPDoGetIniString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
        Dim bInSection As Boolean = False, ix As Integer
        If Not File.Exists(sFile) Then Return sDefault
        For Each sLine As String In File.ReadAllLines(sFile)
            sLine = sLine.Trim
            ix = sLine.IndexOf("=")
            If sLine.StartsWith("[") Then
                bInSection = String.Equals(sLine.Trim("["c, "]"c).Trim, sSection, StringComparison.OrdinalIgnoreCase)
            ElseIf bInSection And ix > 0 Then
                If String.Equals(sLine.Substring(0, ix).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(ix + 1).Trim
            End If
        Next
        Return sDefault
    End Function

    ''' <summary>
    ''' intPnt is 1-based: returns the text from it up to the next comma and moves it past that
    ''' comma; "" once it is past the end.
    ''' </summary>
    Public Function KspGetField(ByRef intPnt As Integer, ByVal sText As String) As String
        Dim ix As Integer
        If intPnt > sText.Length Then Return ""
        ix = sText.IndexOf(","c, intPnt - 1)
        If ix < 0 Then ix = sText.Length
        KspGetField = sText.Substring(intPnt - 1, ix - intPnt + 1)
        intPnt = ix + 2
    End Function

    Public Function KSPMyAppDir() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Sets up log4net from the log4net section of the exe's config (its file appender).
    ''' </summary>
    Public Sub KSPLoggingInit()
        log4net.Config.XmlConfigurator.Configure(New FileInfo(Path.Combine(KSPMyAppDir(), "PLCSIM4NUMBERING.exe.config")))
    End Sub
End Module
