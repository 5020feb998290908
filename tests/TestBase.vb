Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

' The forms share one display and message queue: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the forms at the web services stand-in, started once in this process, and gives each
''' test a new folder. While a test runs, it answers the modal windows that the program opens:
''' a message box or the folder dialog with the button DialogButton, the location list with the
''' entry Location, or closes that list when Location is -1.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Protected Shared ReadOnly Port As Integer = StartStandIn()
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Protected DialogButton As String = "OK"
    Protected Location As Integer = -1
    Private ReadOnly tDialogs As New Timer With {.Interval = 100}

    Private Shared Function StartStandIn() As Integer
        Dim tFree As New TcpListener(IPAddress.Loopback, 0)
        tFree.Start()
        Dim tPort As Integer = CType(tFree.LocalEndpoint, IPEndPoint).Port
        tFree.Stop()
        WebServices.Program.Start(tPort)
        Environment.SetEnvironmentVariable("MELLAFEN_URL", "http://localhost:" & tPort & "/")
        Return tPort
    End Function

    Public Sub New()
        AddHandler tDialogs.Tick, AddressOf AnswerDialogs
        tDialogs.Start()
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each tForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim tList = TryCast(tForm, frmSelectLocation)
            If tList IsNot Nothing AndAlso Location >= 0 Then
                tList.lstLocations.SelectedIndex = Location
                tList.cmdOK.PerformClick()
            ElseIf tList IsNot Nothing Then
                tList.Close()
            ElseIf tForm.GetType().Name = "MessageBoxForm" OrElse tForm.GetType().Name = "DialogForm" Then
                tForm.Controls.OfType(Of Button)().Single(Function(b) b.Text.Replace("&", "") = DialogButton).PerformClick()
            End If
        Next
    End Sub

    Protected Shared Sub PressEnter(pBox As Control)
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pBox, {New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>The arguments that the navigator stand-in records once it has been started.</summary>
    Protected Function NavigatorArguments() As String()
        Dim tLog As String = Path.Combine(Folder, "Navigator", "LORLEVONavLoader3.exe.log")
        For tTry As Integer = 1 To 150
            If File.Exists(tLog) AndAlso New FileInfo(tLog).Length > 0 Then Return File.ReadAllLines(tLog)
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Protected Function IniLines() As String()
        Return File.ReadAllLines(Path.Combine(Folder, "Navigator", "Mellafen.INI"))
    End Function

    ''' <summary>Mellafen.INI as both windows write it; pCNN matches its two CNN lines.</summary>
    Protected Sub AssertIni(pCNN As String)
        Dim tIni = IniLines()
        Assert.Equal("[MELLAFEN]", tIni(0))
        Assert.Matches(pCNN, tIni(1))
        Assert.Equal({"LOCALBIN=" & Folder & "\Bin\", "MULTISESSION=YES", "[CNNS]", "SERVER=LAUNCHER", "[LAUNCHER]"}, tIni.Skip(2).Take(5))
        Assert.Matches(pCNN, tIni(7))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tDialogs.Dispose()
        For Each tForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            tForm.Dispose()
        Next
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

End Class
