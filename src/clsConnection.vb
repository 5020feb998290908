''' <summary>
''' Holds one named connection string.
''' </summary>
Public Class clsConnection

    Public Property Name As String
    Public Property CNN As String

End Class
