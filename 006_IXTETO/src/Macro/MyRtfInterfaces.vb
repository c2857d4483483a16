Namespace Macro
    ''' <summary>
    ''' WindowProc receives an IXTETO.Macro.CMessage, not a Windows Forms Message.
    ''' </summary>
    Friend Interface IWinProc
        Sub WindowProc(ByVal m As IXTETO.Macro.CMessage)
    End Interface

    Friend Interface IActRecorder
        Sub Event_ActRecorded(ByVal a As TestScript.CActt)

    End Interface

End Namespace
