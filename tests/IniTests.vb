''' <summary>
''' Checks clsIni against a Mellafen.INI in the test's own folder. Each test writes the text, loads
''' it through Load (which asserts that LoadFile succeeds), changes it, saves, then checks either
''' the file on disk or a fresh reload.
''' </summary>
Public Class IniTests
    Inherits TestBase

    ''' <summary>
    ''' The folder is created here because Folder is a new path for each test instance and does not
    ''' exist yet.
    ''' </summary>
    Private ReadOnly tFile As String = Path.Combine(Directory.CreateDirectory(Folder).FullName, "Mellafen.INI")

    Private Function Load(pText As String) As clsIni
        File.WriteAllText(tFile, pText)
        Dim tIni As New clsIni
        Assert.True(tIni.LoadFile(tFile, False))
        Return tIni
    End Function

    <Fact>
    Public Sub FindsChangesAddsAndDeletesItemsAndSavesThemInOrder()
        ' The text has a section to delete ([OLD]) and a repeated key (SERVER) in [CNNS].
        Dim tIni = Load("[OLD]" & vbCrLf & "X=1" & vbCrLf & "[MELLAFEN]" & vbCrLf & "LOCALBIN=C:\Bin\" & vbCrLf & "[CNNS]" & vbCrLf & "SERVER=ONE" & vbCrLf & "SERVER=TWO" & vbCrLf & "[OTHER]" & vbCrLf & "KEY=1" & vbCrLf)

        Assert.Equal("C:\Bin\", tIni.Find("MELLAFEN", "LOCALBIN"))
        Assert.Equal("DEF", tIni.Find("MELLAFEN", "MISSING", "DEF"))
        Assert.Equal("NOT FOUND", tIni.Find("NOSECTION", "LOCALBIN"))
        ' Find returns the first SERVER, ReadEqual then returns the next one, and it gives "NOT
        ' FOUND" once they run out.
        Assert.Equal("ONE", tIni.Find("CNNS", "SERVER"))
        Assert.Equal("TWO", tIni.ReadEqual("CNNS", "SERVER"))
        Assert.Equal("NOT FOUND", tIni.ReadEqual("CNNS", "SERVER"))

        ' Changing a key that is missing adds it to its section, and Add to a missing section
        ' creates that section at the end, as the saved order below requires.
        tIni.Change("MELLAFEN", "LOCALBIN", "D:\Bin\")
        tIni.Change("MELLAFEN", "MULTISESSION", "YES")
        tIni.Add("CNNS", "SERVER", "THREE")
        tIni.Add("LAUNCHER", "NAME", "L1")
        Assert.True(tIni.Delete("OTHER", "KEY"))
        Assert.True(tIni.Delete("OLD"))
        ' Save("") writes back to the file that was loaded.
        tIni.Save("")

        Assert.Equal({"[MELLAFEN]", "LOCALBIN=D:\Bin\", "MULTISESSION=YES", "[CNNS]", "SERVER=ONE", "SERVER=TWO", "SERVER=THREE", "[LAUNCHER]", "NAME=L1"}, File.ReadAllLines(tFile))
        Dim tAgain As New clsIni
        tAgain.LoadFile(tFile)
        Assert.Equal("L1", tAgain.Find("LAUNCHER", "NAME"))
    End Sub

    <Theory>
    <InlineData("", "User ID=ann;Password=pw;x=1", "Password=$$")>
    <InlineData("NO_ENCRYPT=TRUE", "User ID=ann;Password=pw;x=1", "Password=pw;x=1")>
    <InlineData("", "Integrated Security=SSPI", "CNN=server=db,1433;database=NAV;Integrated Security=SSPI")>
    Public Sub KeepsTheConnectionPasswordEncryptedUnlessNoEncrypt(pSetting As String, pLogin As String, pSaved As String)
        ' With encryption on, the password is stored as $$ followed by cipher text.
        ' NO_ENCRYPT=TRUE keeps it plain, and a string with no password is saved unchanged. In
        ' every case, loading again gives back tCNN.
        Dim tCNN As String = "server=db,1433;database=NAV;" & pLogin
        Dim tIni = Load("[MELLAFEN]" & vbCrLf & pSetting & vbCrLf)
        tIni.Encrypt = True
        tIni.Change("MELLAFEN", "CNN", tCNN)
        tIni.Save("")

        Assert.Contains(pSaved, File.ReadAllText(tFile))
        Assert.Equal(tCNN, Load(File.ReadAllText(tFile)).Find("MELLAFEN", "CNN"))
    End Sub

    <Fact>
    Public Sub LoadFileWithCreateMakesTheMissingFile()
        Dim tIni As New clsIni
        ' The load runs on a task with a 10 s wait, so a hang fails the test instead of blocking
        ' the run.
        Dim tLoad = Task.Run(Function() tIni.LoadFile(tFile, True))

        Assert.True(tLoad.Wait(10000) AndAlso tLoad.Result)
        Assert.True(File.Exists(tFile))
    End Sub

    <Fact>
    Public Sub AnErrorAsksAbortRetryIgnoreAndIgnoreLeavesTheCall()
        ' TestBase's timer clicks Ignore on the error box.
        DialogButton = "Ignore"
        Dim tIni = Load("[MELLAFEN]" & vbCrLf & "LOCALBIN=C:\Bin\" & vbCrLf)
        ' Pointing past the last item makes Update fail. After Ignore, LOCALBIN keeps its old
        ' value.
        tIni.gCurrent = tIni.Ini.Length

        tIni.Update("D:\Bin\")

        Assert.Equal("IGNORE", cErrCtl.gRTN)
        Assert.Equal("C:\Bin\", tIni.Find("MELLAFEN", "LOCALBIN"))
    End Sub

End Class
