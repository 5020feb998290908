Public Class clsErrCtl

    Public gMode As String
    Public gRTN As String

    ''' <summary>
    ''' Shows the error with Abort, Retry and Ignore, and keeps the answer in gRTN for the caller.
    ''' </summary>
    Public Sub ErrorEvent(pMessage As String)
        Select Case MsgBox(pMessage, MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Critical)
            Case MsgBoxResult.Retry : gRTN = "RETRY"
            Case MsgBoxResult.Ignore : gRTN = "IGNORE"
            Case Else : gRTN = "ABORT"
        End Select
    End Sub

End Class
