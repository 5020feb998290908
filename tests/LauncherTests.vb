''' <summary>
''' Drives the classic window frmMain against the local web service that TestBase starts. It types a
''' user and password, launches by Enter or button, then checks the arguments the navigator logged,
''' Mellafen.INI and the Start menu shortcuts, or the error label when launching fails.
''' </summary>
Public Class LauncherTests
    Inherits TestBase

    Private ReadOnly tStartMenu As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)

    Private Function NewLauncher(pUser As String, pPassword As String) As frmMain
        Dim tForm As New frmMain
        tForm.Show()
        tForm.txtUserID.Text = pUser
        tForm.txtPassword.Text = pPassword
        Return tForm
    End Function

    <Fact>
    Public Sub EnterLaunchesInstallsWritesTheIniAndStartsTheNavigator()
        ' Old shortcuts are removed first, so the checks below only see the ones this launch
        ' wrote.
        File.Delete(tStartMenu & "\LORLEVONavLoader3.lnk")
        File.Delete(tStartMenu & "\LORLEVOConnection3.lnk")
        Dim tForm = NewLauncher("ann", "ann-pw")
        ' gFolder is shared by the whole program, so each test sets it itself. The wrench test
        ' leaves it alone and types the folder into frmAdvanced instead.
        gFolder = Folder
        PressEnter(tForm.txtPassword)

        Assert.Equal({"-u=ann", "-p=ann-pw"}, NavigatorArguments())
        Assert.True(tForm.IsDisposed)
        ' The port is the local service's, and the password is saved as $$ followed by characters
        ' other than ';'.
        Dim tCNN As String = "^CNN=server=localhost," & Port & ";database=NAVCLASSIC;User ID=ann;Password=\$\$[^;]+$"
        AssertIni(tCNN)
        For Each tProgram As String In {"LORLEVONavLoader3", "LORLEVOConnection3"}
            ' The shortcut file is plain text naming its target, so the target path can be found
            ' in it with Contains.
            Assert.Contains(Folder & "\Navigator\" & tProgram & ".exe", File.ReadAllText(tStartMenu & "\" & tProgram & ".lnk"))
        Next
    End Sub

    <Fact>
    Public Sub TheWrenchShowsTheFolderAndTheTypedOneIsWhereLaunchInstalls()
        Dim tForm = NewLauncher("ann", "ann-pw")
        tForm.cmdConfig.PerformClick()
        Dim tConfig = Application.OpenForms.OfType(Of frmAdvanced)().Single()

        Assert.Equal(gFolder, tConfig.txtFolder.Text)
        tConfig.txtFolder.Text = Folder
        ' The typed folder does not exist yet; the folder dialog is cancelled.
        DialogButton = "Cancel"
        tConfig.cmdDir.PerformClick()
        ' Cancelling the folder dialog keeps the typed folder, and launching then installs there.
        Assert.Equal(Folder, tConfig.txtFolder.Text)
        tForm.cmdLaunch.PerformClick()

        Assert.Equal({"-u=ann", "-p=ann-pw"}, NavigatorArguments())
    End Sub

    <Fact>
    Public Sub APasswordWithASpaceReachesTheNavigatorAsOneArgument()
        Dim tForm = NewLauncher("dee", "dee pw")
        gFolder = Folder
        tForm.cmdLaunch.PerformClick()

        ' The space must not split the password into two arguments.
        Assert.Equal({"-u=dee", "-p=dee pw"}, NavigatorArguments())
    End Sub

    <Theory>
    <InlineData("", "ann-pw", "Invalid User ID")>
    <InlineData("ann", "", "Invalid Password")>
    <InlineData("ann", "wrong", "The user name or password is incorrect.")>
    Public Sub ShowsTheErrorAndInstallsNothing(pUser As String, pPassword As String, pError As String)
        Dim tForm = NewLauncher(pUser, pPassword)
        gFolder = Folder
        tForm.cmdLaunch.PerformClick()

        Assert.True(tForm.lblError.Visible)
        Assert.Equal(pError, tForm.lblError.Text)
        ' An error must leave the folder uncreated, meaning nothing was installed.
        Assert.False(Directory.Exists(Folder))
    End Sub

End Class
