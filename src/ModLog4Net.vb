Imports log4net
Imports System.Reflection

''' <summary>
''' Routes each message to a single log4net logger at the level picked by an integer code, and codes
''' that match no case are dropped without error.
''' </summary>
Module ModLog4Net

    ''' <summary>
    ''' Named after the module's declaring type, so every call here shares one logger name and its
    ''' configuration.
    ''' </summary>
    Private ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    Enum GT_Log4Net
        InfoLog = 1
        WarnLog = 2
        FatalLog = 3
        ErrorLog = 4
        DebugLog = 5
    End Enum

    ''' <summary>
    ''' 5 (DebugLog) logs nothing, and 9 writes a fixed start message and ignores sMsg.
    ''' </summary>
    Public Sub DoLog4Net(ByVal intSelectNo As Integer, ByVal sMsg As String)
        Select Case intSelectNo
            Case GT_Log4Net.InfoLog
                log.Info(sMsg)
            Case GT_Log4Net.WarnLog
                log.Warn(sMsg)
            Case GT_Log4Net.FatalLog
                log.Fatal(sMsg)
            Case GT_Log4Net.ErrorLog
                log.Error(sMsg)
            Case 9
                log.Debug("Program Started")
        End Select
    End Sub

End Module
