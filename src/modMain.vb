Module modMain

    Public gFolder As String
    Public cFrmMain As frmMain
    Public cFrmMain2 As frmMain2
    Public cErrCtl As New clsErrCtl
    Public cINI As New clsIni

    ''' <summary>
    ''' One command-line argument in quotes, so that spaces and quotes stay inside it: a quote is
    ''' escaped with a backslash, and the backslashes before a quote or the end are doubled.
    ''' </summary>
    Public Function QuoteArgument(pValue As String) As String
        pValue = System.Text.RegularExpressions.Regex.Replace(pValue, "(\\*)""", "$1$1\""")
        Return """" & System.Text.RegularExpressions.Regex.Replace(pValue, "(\\+)$", "$1$1") & """"
    End Function

End Module
