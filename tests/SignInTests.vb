''' <summary>
''' Runs the same checks for the sign-in window frmMain2. SignIn sets the form's own gFolder, fills
''' both boxes and clicks sign in. TestBase closes the location list, or picks the entry given by
''' Location.
''' </summary>
Public Class SignInTests
    Inherits TestBase

    Private Function SignIn(pUser As String, pPassword As String) As frmMain2
        Dim tForm As New frmMain2
        tForm.Show()
        tForm.gFolder = Folder
        tForm.txtUserID.Text = pUser
        tForm.txtPassword.Text = pPassword
        tForm.cmdSignIn.PerformClick()
        Return tForm
    End Function

    <Fact>
    Public Sub SignsInInstallsTheNavigatorWritesTheIniAndStartsIt()
        Dim tForm = SignIn("ann", "ann-pw")

        Assert.Equal({"-u=ann", "-p=ann-pw"}, NavigatorArguments())
        Assert.True(tForm.IsDisposed)
        Assert.True(File.Exists(Path.Combine(Folder, "Navigator", "LORLEVOConnection3.exe")))
        ' Signing in also creates Bin\CACHE under the chosen folder.
        Assert.True(Directory.Exists(Path.Combine(Folder, "Bin", "CACHE")))
        ' The Inside server's port is closed, so the Outside connection is taken.
        Dim tCNN As String = "^CNN=server=localhost," & Port & ";database=NAV10;User ID=ann;Password=\$\$[^;]+$"
        AssertIni(tCNN)

        ' The log is deleted so NavigatorArguments waits for the second start instead of reading
        ' the first. Signing in again into the same folder must still leave only one
        ' SERVER=LAUNCHER line.
        File.Delete(Path.Combine(Folder, "Navigator", "LORLEVONavLoader3.exe.log"))
        SignIn("ann", "ann-pw")
        Assert.Equal({"-u=ann", "-p=ann-pw"}, NavigatorArguments())
        Assert.Equal(1, IniLines().Count(Function(l) l = "SERVER=LAUNCHER"))
    End Sub

    <Fact>
    Public Sub EnterSignsInAtTheChosenLocationWithItsInsideConnectionWhenItsPortAnswers()
        ' Makes TestBase pick the second entry in bob's location list.
        Location = 1
        Dim tForm As New frmMain2
        tForm.Show()
        tForm.gFolder = Folder
        tForm.txtUserID.Text = "bob"
        tForm.txtPassword.Text = "bob-pw"
        ' Enter is sent to the inner TextBox1, the box that handles the key.
        PressEnter(tForm.txtPassword.TextBox1)

        Assert.Equal({"-u=bob", "-p=bob-pw"}, NavigatorArguments())
        ' The second INI line is the CNN line, here for the NAV20 database.
        Assert.StartsWith("CNN=server=localhost," & Port & ";database=NAV20;", IniLines()(1))
    End Sub

    <Fact>
    Public Sub APasswordWithASpaceReachesTheNavigatorAsOneArgument()
        SignIn("dee", "dee pw")

        Assert.Equal({"-u=dee", "-p=dee pw"}, NavigatorArguments())
    End Sub

    <Theory>
    <InlineData("", "ann-pw", "Invalid User ID")>
    <InlineData("ann", "", "Invalid Password")>
    <InlineData("ann", "wrong", "Unable to sign in. Please try again.")>
    <InlineData("bob", "bob-pw", "Unable to sign in. Please try again.")>
    <InlineData("cyd", "cyd-pw", "Login successful. Database connection failed.")>
    Public Sub ShowsTheErrorAndInstallsNothing(pUser As String, pPassword As String, pError As String)
        ' bob's location list is closed without a choice.
        Dim tForm = SignIn(pUser, pPassword)

        ' For cyd the sign-in itself succeeds and only the connection fails, yet nothing may be
        ' installed.
        Assert.True(tForm.lblError.Visible)
        Assert.Equal(pError, tForm.lblError.Text)
        Assert.False(Directory.Exists(Folder))
    End Sub

    <Fact>
    Public Sub ShowUnmasksThePasswordAndMasksItAgain()
        Dim tForm As New frmMain2
        tForm.Show()

        tForm.chkShowPW.Checked = True
        ' ChrW(0) means the text is shown unmasked; unchecking must bring back the '•' mask.
        Assert.Equal(ChrW(0), tForm.txtPassword.TextBox1.PasswordChar)
        tForm.chkShowPW.Checked = False
        Assert.Equal("•"c, tForm.txtPassword.TextBox1.PasswordChar)
    End Sub

End Class
