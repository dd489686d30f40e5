Imports log4net
Imports System.Reflection

Module ModLog4Net

    Private ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    Enum GT_Log4Net
        InfoLog = 1
        WarnLog = 2
        FatalLog = 3
        ErrorLog = 4
        DebugLog = 5
    End Enum

    ''' <summary>
    ''' Matches on literal numbers: 5 (DebugLog) logs nothing, and 9 writes a fixed start message
    ''' and ignores sMsg.
    ''' </summary>
    Public Sub DoLog4Net(ByVal intSelectNo As Integer, ByVal sMsg As String)
        Select Case intSelectNo
            Case 1
                log.Info(sMsg)
            Case 2
                log.Warn(sMsg)
            Case 3
                log.Fatal(sMsg)
            Case 4
                log.Error(sMsg)
            Case 9
                log.Debug("Program Started")
        End Select
    End Sub

End Module
