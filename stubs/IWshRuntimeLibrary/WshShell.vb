' Stand-in for the Windows Script Host object library (COM, ProgId "WScript.Shell"), which is not
' to be had here. CreateShortcut gives a shortcut whose Save writes a small text file at the
' shortcut's path naming its target.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell

    Public Function CreateShortcut(PathLink As String) As Object
        Return New WshShortcut With {.FullName = PathLink}
    End Function

End Class

Public Class WshShortcut

    Public Property FullName As String
    Public Property TargetPath As String
    Public Property Arguments As String
    Public Property Description As String
    Public Property IconLocation As String
    Public Property WorkingDirectory As String
    Public Property WindowStyle As Integer

    Public Sub Save()
        File.WriteAllText(FullName, "TargetPath=" & TargetPath & vbCrLf & "Arguments=" & Arguments & vbCrLf)
    End Sub

End Class
