Module modMain

    Public gFolder As String
    Public cFrmMain As frmMain
    Public cFrmMain2 As frmMain2
    Public cErrCtl As New clsErrCtl
    Public cINI As New clsIni

End Module
