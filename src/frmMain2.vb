Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Web.Script.Serialization
Imports ZalreLix.XNetSimple

Public Class frmMain2

    Public gFolder As String
    ''' <summary>
    ''' The base address comes from the MELLAFEN_URL environment variable when it is set and from
    ''' the built-in default otherwise. "auth" and "xnet/resource/getconnection" are appended with
    ''' no separator, so an override must end with a slash.
    ''' </summary>
    Private _URL As String = If(Environment.GetEnvironmentVariable("MELLAFEN_URL"), "https://webservices2.mellafen.example/")
    ''' <summary>
    ''' Created once in Load against the auth endpoint and reused by every authentication pass in
    ''' GetCNNString.
    ''' </summary>
    Private XNetLogin As XNetSimpleLoginManager
    ''' <summary>
    ''' Sent with the user's credentials on every AuthenticateUser call.
    ''' </summary>
    Private XNetClient As String = "<client-id>"
    Private XNetClientSecret As String = "<client-secret>"

    ''' <summary>
    ''' Computes gFolder, styles both text boxes and builds the login manager before sign-in can
    ''' run. It then starts the focus timer, which picks the box to focus once the form is up.
    ''' </summary>
    Private Sub frmMain2_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        cFrmMain2 = Me

        cErrCtl.gMode = ""

        gFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Mellafen"

        pbxBackground.Focus()

        With txtUserID
            .BackColor = Color.White
            .BorderSize = 1
            .Icon = ImageList1.Images(0)
            .PlaceHolder = "Username"
            .PlaceHolderColor = Color.FromArgb(180, 180, 180)
        End With


        With txtPassword
            .BackColor = Color.White
            .BorderSize = 1
            .Icon = ImageList1.Images(1)
            .PasswordChar = "•"
            .PlaceHolder = "Password"
            .PlaceHolderColor = Color.FromArgb(180, 180, 180)
        End With

        ' _URL is read only here for login, so the auth endpoint is fixed for the form's lifetime.
        XNetLogin = New XNetSimpleLoginManager(_URL & "auth")

        timFocus.Start()

    End Sub

    ''' <summary>
    ''' Sign-in runs in this order: validate input, fetch a connection string, create folders,
    ''' extract the helper executables if they are absent, update the INI, launch the loader and
    ''' close the form. The Enter key in the password box also calls this with Nothing arguments.
    ''' </summary>
    Private Sub cmdSignIn_Click(sender As Object, e As EventArgs) Handles cmdSignIn.Click

        Dim tUserId As String
        Dim tPswd As String
        Dim tCNN As String
        Dim tPath As String
        Dim tPathShortcut As String
        Dim tStartDir As String

        Dim bLauncher As Boolean

        Dim tDateTime As Date

        ' From here on any runtime error, except the guarded Start Menu folder creation below,
        ' jumps to Err_Exit. That shows Err.Description in a message box and leaves the form open
        ' for another try.
        On Error GoTo Err_Exit

        lblError.Text = ""
        lblError.Visible = False

        ' Input made only of spaces is rejected here, but the untrimmed text is what gets sent and
        ' passed to the loader.
        If Trim(txtUserID.Text) = "" Then
            lblError.Text = "Invalid User ID"
            lblError.Visible = True
            Exit Sub
        End If

        If Trim(txtPassword.Text) = "" Then
            lblError.Text = "Invalid Password"
            lblError.Visible = True
            Exit Sub
        End If

        tUserId = txtUserID.Text
        tPswd = txtPassword.Text

        ' The result is "" when login fails or the location choice is cancelled. It is the exact
        ' text "Database connection failed." when neither server answered, and a connection string
        ' otherwise. That text must match GetConnectionStringFromResponse word for word.
        tCNN = GetCNNString(tUserId, tPswd)
        If tCNN = "" Then
            lblError.Text = "Unable to sign in. Please try again."
            lblError.Visible = True
            Exit Sub
        End If

        If tCNN = "Database connection failed." Then
            lblError.Text = "Login successful. Database connection failed."
            lblError.Visible = True
            Exit Sub
        End If

        ' Parents are created before children. Security_Set runs only on a folder made just now,
        ' so folders that already exist keep their current ACLs. The root and Navigator get the
        ' default ReadAndExecute, while Bin and Bin\CACHE get Modify.
        tPath = gFolder
        If Not System.IO.Directory.Exists(tPath) Then
            System.IO.Directory.CreateDirectory(tPath)
            Security_Set(tPath)
        End If

        tPath = gFolder & "\Navigator"
        If Not System.IO.Directory.Exists(tPath) Then
            System.IO.Directory.CreateDirectory(tPath)
            Security_Set(tPath)
        End If

        tPath = gFolder & "\Bin"
        If Not System.IO.Directory.Exists(tPath) Then
            System.IO.Directory.CreateDirectory(tPath)
            Security_Set(tPath, FileSystemRights.Modify)
        End If

        tPath = gFolder & "\Bin\CACHE"
        If Not System.IO.Directory.Exists(tPath) Then
            System.IO.Directory.CreateDirectory(tPath)
            Security_Set(tPath, FileSystemRights.Modify)
        End If

        ' The shortcut folder first targets the all-users Start Menu.
        tPathShortcut = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu) & "\Programs\MELLAFEN\"
Try1:
        If Not System.IO.Directory.Exists(tPathShortcut) Then
            ' If creating the all-users folder fails, Try2 switches to the current user's Start
            ' Menu and jumps back to Try1. The handler is reset right after creation, so
            ' Security_Set failures still go to Err_Exit.
            On Error GoTo Try2
            System.IO.Directory.CreateDirectory(tPathShortcut)
            On Error GoTo Err_Exit
            Security_Set(tPathShortcut)
        End If

        '----------------------------------------------
        'LORLEVONavLoader3
        '----------------------------------------------
        tPath = gFolder & "\Navigator\LORLEVONavLoader3.exe"
        ' The embedded executable is written only when no copy exists, so an existing file is
        ' never replaced. The desktop and Start Menu shortcuts are made only alongside a fresh
        ' extraction.
        If Not System.IO.File.Exists(tPath) Then

            Dim buffer() As Byte = My.Resources.LORLEVONavLoader3
            ' The file is known to be absent, so OpenOrCreate creates it. UBound + 1 is the full
            ' byte count of the resource.
            Dim fs As New FileStream(tPath, FileMode.OpenOrCreate, FileAccess.Write)
            fs.Write(buffer, 0, UBound(buffer) + 1)
            fs.Close()

            Security_Set(tPath)

            ' The extracted file gets a fixed last-write time, not the time of extraction.
            tDateTime = CDate("03/09/2022 10:04:47 AM")
            System.IO.File.SetLastWriteTime(tPath, tDateTime)

            ' The loader gets both a common desktop shortcut and a Start Menu shortcut. The
            ' connection tool below gets only the Start Menu one.
            tStartDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) & "\"
            '----------------------
            CreateShortCut(tPath, tStartDir, "Mellafen")
            '----------------------
            CreateShortCut(tPath, tPathShortcut, "Mellafen")

        End If

        '----------------------------------------------
        'LORLEVOConnection
        '----------------------------------------------
        tPath = gFolder & "\Navigator\LORLEVOConnection3.exe"
        If Not System.IO.File.Exists(tPath) Then

            Dim buffer() As Byte = My.Resources.LORLEVOConnection3
            Dim fs As New FileStream(tPath, FileMode.OpenOrCreate, FileAccess.Write)
            fs.Write(buffer, 0, UBound(buffer) + 1)
            fs.Close()

            Security_Set(tPath)

            tDateTime = CDate("03/09/2022 09:44:55 AM")
            System.IO.File.SetLastWriteTime(tPath, tDateTime)

            CreateShortCut(tPath, tPathShortcut, "LORLEVOConn")
        End If

        '----------------------------------------------
        'INI File
        '----------------------------------------------
        tPath = gFolder & "\Navigator\Mellafen.INI"
        ' A missing INI starts with just its section header and is given Modify so that any user's
        ' sign-in can rewrite it.
        If Not System.IO.File.Exists(tPath) Then
            Dim objWriter As StreamWriter = File.CreateText(tPath)
            objWriter.WriteLine("[MELLAFEN]")
            objWriter.Flush()
            objWriter.Close()
            Security_Set(tPath, FileSystemRights.Modify)
        End If

        ' The file is loaded with Encrypt switched on, and its main section is overwritten with
        ' this sign-in's connection string, local Bin path and multi-session flag.
        cINI.LoadFile(tPath, False)
        cINI.Encrypt = True
        cINI.Change("MELLAFEN", "CNN", tCNN)
        cINI.Change("MELLAFEN", "LOCALBIN", gFolder & "\Bin\")
        cINI.Change("MELLAFEN", "MULTISESSION", "YES")

        ' Find returns the first SERVER value under CNNS and ReadEqual the next ones, with "NOT
        ' FOUND" ending the scan. LAUNCHER is added only when no entry matched in any letter case,
        ' so repeated sign-ins do not add duplicate server entries.
        bLauncher = False
        tPath = cINI.Find("CNNS", "SERVER", "", False)
        Do Until tPath = "NOT FOUND"
            If UCase(tPath) = Trim(UCase("LAUNCHER")) Then
                bLauncher = True
            End If
            tPath = cINI.ReadEqual("CNNS", "SERVER")
        Loop
        If bLauncher = False Then
            cINI.Add("CNNS", "SERVER", Trim("LAUNCHER"))
        End If

        ' The LAUNCHER section gets the same connection string as the main section before
        ' everything is written back by Save.
        cINI.Change("LAUNCHER", "CNN", tCNN)
        cINI.Save("")

        tPath = gFolder & "\Navigator\LORLEVONavLoader3.exe"

        Dim tStartInfo As New ProcessStartInfo
        tStartInfo.FileName = tPath
        ' The loader receives the credentials as -u= and -p= arguments, each passed through
        ' QuoteArgument.
        tStartInfo.Arguments = "-u=" & QuoteArgument(txtUserID.Text) & " -p=" & QuoteArgument(txtPassword.Text)

        Process.Start(tStartInfo)
        Me.Close()

        Exit Sub
Try2:
        tPathShortcut = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\Programs\MELLAFEN\"
        GoTo Try1

Err_Exit:


        MsgBox("Err-" & Err.Description)
        Exit Sub


    End Sub

    ''' <summary>
    ''' Authentication starts with an empty location ID. A token ends the loop. A location list with
    ''' one entry retries with that entry's Nav_Id, and a longer list asks the user first. For
    ''' example, if the first call returns two locations and the user picks one, the second call
    ''' with its Nav_Id returns the token, which is exchanged for the connection string.
    ''' </summary>
    Private Function GetCNNString(pUserID As String, pPassword As String) As String

        Dim tToken As XNetSimpleLoginManager.TokenModel = Nothing
        Dim tResponse As XNetSimpleLoginManager.HttpResponseModel = Nothing
        Dim tResult As XNetSimpleLoginManager.SelectLocationModel
        Dim tLocationID As String = ""

        Do
            tResponse = XNetLogin.AuthenticateUser(XNetClient, XNetClientSecret, pUserID, pPassword, tLocationID)
            tResult = Nothing

            ' A Nothing response leaves both tResult and tToken Nothing, so the loop exits and ""
            ' is returned.
            If tResponse IsNot Nothing Then
                Select Case tResponse.StatusCode
                    Case System.Net.HttpStatusCode.OK
                        If TypeOf tResponse.ResponseModel Is XNetSimpleLoginManager.TokenModel Then
                            'Authenticated
                            tToken = CType(tResponse.ResponseModel, XNetSimpleLoginManager.TokenModel)
                        Else
                            'Select Locations Model
                            tResult = CType(tResponse.ResponseModel, XNetSimpleLoginManager.SelectLocationModel)
                        End If

                    Case System.Net.HttpStatusCode.ServiceUnavailable
                        lblError.Text = "Remote login service unavailable"

                    ' Non-OK replies only set lblError.Text here. The caller decides whether the
                    ' label is shown and what it finally says.
                    Case Else
                        lblError.Text = tResponse.ResponseModel.Message

                End Select
            End If

            ' Leaving the loop without a token, through an error, an empty Nav_Id or a cancelled
            ' picker, makes the function return "".
            If tResult Is Nothing Then
                Exit Do
            Else
                If tResult.SelectLocation.Count = 1 Then
                    tLocationID = tResult.SelectLocation.First.Nav_Id

                    If tLocationID = "" Then
                        Exit Do

                    End If

                Else
                    tLocationID = SelectLocation(tResult.SelectLocation)

                    If tLocationID = "" Then
                        Exit Do

                    End If

                End If

            End If

        Loop

        If tToken Is Nothing Then
            Return ""

        Else
            Return GetConnectionString(tToken)

        End If

    End Function

    ''' <summary>
    ''' Shows the picker modally and returns the chosen location's Nav_Id. Closing the picker
    ''' without a selection returns "". The dialog is disposed before returning.
    ''' </summary>
    Private Function SelectLocation(pLocations As List(Of XNetSimpleLoginManager.LocationDataModel)) As String

        Dim tLocation As XNetSimpleLoginManager.LocationDataModel = Nothing
        Dim tFrm As New frmSelectLocation

        tFrm.StartPosition = FormStartPosition.CenterParent

        tFrm.Locations = pLocations
        tFrm.ShowDialog()

        If tFrm.SelectedLocation IsNot Nothing Then
            tLocation = tFrm.SelectedLocation
        End If

        If tFrm IsNot Nothing Then
            tFrm.Dispose()
        End If

        If tLocation IsNot Nothing Then
            Return tLocation.Nav_Id
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Sends a GET request carrying the bearer token. A WebException that has a response is
    ''' unwrapped, so an error status yields "" instead of an exception. A WebException with no
    ''' response leaves tWebResponse Nothing and also gives "".
    ''' </summary>
    Private Function GetConnectionString(pToken As XNetSimpleLoginManager.TokenModel) As String

        Dim tWebRequest As System.Net.HttpWebRequest = Nothing
        Dim tWebResponse As System.Net.HttpWebResponse
        Dim tConnString As String = ""

        tWebRequest = BuildGetConnectionStringRequest(pToken.Token)

        If tWebRequest IsNot Nothing Then
            Try
                tWebResponse = tWebRequest.GetResponse()
            Catch wex As WebException
                tWebResponse = wex.Response
            End Try

            If tWebResponse IsNot Nothing Then
                If tWebResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                    tConnString = GetConnectionStringFromResponse(ParseResponse(tWebResponse))

                Else
                    tConnString = ""

                End If
                tWebResponse.Close()
            End If
        End If

        tWebResponse = Nothing
        tWebRequest = Nothing

        Return tConnString

    End Function

    ''' <summary>
    ''' The body must be a JSON array of objects with Name and CNN, and the last "Inside" and last
    ''' "Outside" entries win. Example: Inside "server=hostA,1444;…" does not answer within a second
    ''' but Outside does, so Outside is returned. If neither answers, the sentinel text is returned.
    ''' A body of "INVALID" is not JSON, so deserialization raises and sign-in reports it through
    ''' Err_Exit.
    ''' </summary>
    Private Function GetConnectionStringFromResponse(pConnectionString As String) As String

        Dim tReturn As String
        Dim tConns As List(Of clsConnection)
        Dim tInside As String
        Dim tOutside As String

        tReturn = ""
        tInside = ""
        tOutside = ""

        tConns = DeserializeJson(Of List(Of clsConnection))(pConnectionString)

        For Each tConn As clsConnection In tConns

            If tConn.Name = "Inside" Then
                tInside = tConn.CNN

            ElseIf tConn.Name = "Outside" Then
                tOutside = tConn.CNN

            End If

        Next

        If PortOpen(tInside) Then
            tReturn = tInside

        ElseIf PortOpen(tOutside) Then
            tReturn = tOutside

        Else
            tReturn = "Database connection failed."

        End If

        Return tReturn

    End Function


    ''' <summary>
    ''' Returns Object, so the caller's assignment to a typed list relies on an implicit conversion.
    ''' </summary>
    Public Function DeserializeJson(Of T)(ByVal Json As String) As Object
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        Return serializer.Deserialize(Of T)(Json)
    End Function

    ''' <summary>
    ''' Reads the whole body. Any read failure gives the literal "INVALID", and the reader is
    ''' disposed either way.
    ''' </summary>
    Private Function ParseResponse(pResponse As System.Net.HttpWebResponse) As String

        Dim tReader As StreamReader = Nothing
        Dim tStr As String


        Try
            tReader = New StreamReader(pResponse.GetResponseStream())
            tStr = tReader.ReadToEnd

        Catch ex As Exception
            tStr = "INVALID"

        End Try

        If tReader IsNot Nothing Then
            tReader.Dispose()

        End If

        Return tStr

    End Function


    ''' <summary>
    ''' Flattens a one-level JSON object into an n×2 key/value array. Example: {"a": "1", "b":
    ''' "x:y"} becomes a:1,b:x:y after stripping, then rows (a, 1) and (b, x:y). Only the text
    ''' before the first colon becomes the key.
    ''' </summary>
    Private Function ParseJsonResponse(pResponse As String) As Array

        Dim tArr As Array
        Dim tItemArr(,) As String = New String(0, 0) {}
        Dim tCnt As Integer = 0
        Dim tItem As String

        pResponse = Replace(pResponse, "{", "")
        pResponse = Replace(pResponse, "}", "")
        pResponse = Replace(pResponse, vbCrLf, "")
        pResponse = Replace(pResponse, vbCr, "")
        pResponse = Replace(pResponse, vbLf, "")
        pResponse = Replace(pResponse, Chr(34), "")
        pResponse = Replace(pResponse, " ", "")

        tArr = Split(pResponse, ",")

        ReDim tItemArr(tArr.Length - 1, 1)

        For Each x In tArr
            tItem = x

            tItemArr(tCnt, 0) = Split(tItem, ":")(0)
            tItemArr(tCnt, 1) = Replace(tItem, Split(tItem, ":")(0) & ":", "")

            tCnt = tCnt + 1
        Next

        Return tItemArr

    End Function


    ''' <summary>
    ''' Building the request sends nothing, so a retry happens only if creating or configuring the
    ''' request throws. That allows four attempts in total before Nothing is returned, which
    ''' GetConnectionString turns into "".
    ''' </summary>
    Private Function BuildGetConnectionStringRequest(pToken As String) As System.Net.HttpWebRequest

        Dim retries As Integer = 3
        Dim request As System.Net.HttpWebRequest
        Dim tRequestURL As String = _URL & "xnet/resource/getconnection"
        Dim tAuthorization As String = "Bearer " & pToken

        Do

            Try

                ' ServicePointManager.SecurityProtocol is process-wide, so this also affects every
                ' later HTTPS connection in the application.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or
                                                                  System.Net.SecurityProtocolType.Tls11 Or
                                                                  System.Net.SecurityProtocolType.Tls12


                request = CType(System.Net.WebRequest.Create(tRequestURL), HttpWebRequest)

                request.Method = "GET"
                request.Accept = "application/json"

                request.Headers.Add(HttpRequestHeader.Authorization, tAuthorization)

                Return request

            Catch ex As Exception
                If retries > 0 Then
                    retries -= 1

                Else
                    Return Nothing

                End If

            End Try

        Loop

    End Function

    ''' <summary>
    ''' Uses a late-bound WScript.Shell to write ShortCutName.lnk into ShortCutPath. Exceptions are
    ''' swallowed, so a failed shortcut never stops sign-in.
    ''' </summary>
    Private Function CreateShortCut(TargetName As String, ShortCutPath As String, ShortCutName As String) As Boolean

        Const WshNormalFocus = 1 ' Open window with focus.

        Try

            With CreateObject("WScript.Shell").CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")
                .TargetPath = TargetName
                .WindowStyle = WshNormalFocus  '/ Optional.
                .Save()
            End With
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Uses the early-bound WSH types. pLink is the shortcut file name relative to the current
    ''' user's Start Menu. The icon is taken from index 0 of the executable, and the working
    ''' directory is the executable's folder.
    ''' </summary>
    Public Function CreateShortCutOnStartMenu(ByVal pExePath As String, ByVal pLink As String) As Boolean

        Dim tStartPath As String
        Dim tShortCutPath As String
        Dim tShortCut As IWshRuntimeLibrary.WshShortcut
        Dim tWSH As IWshRuntimeLibrary.WshShell

        tStartPath = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
        tShortCutPath = tStartPath & "\" & pLink

        tWSH = New IWshRuntimeLibrary.WshShell

        tShortCut = tWSH.CreateShortcut(tShortCutPath)

        tShortCut.TargetPath = pExePath
        tShortCut.WindowStyle = 1
        tShortCut.Description = System.IO.Path.GetFileNameWithoutExtension(pExePath)
        tShortCut.IconLocation = pExePath & ",0"
        tShortCut.WorkingDirectory = System.IO.Path.GetDirectoryName(pExePath)
        tShortCut.Arguments = ""
        tShortCut.Save()

    End Function


    ''' <summary>
    ''' Every user may read and run what is installed; only what every user's sign-in and navigator
    ''' write (the Bin folders and the INI) is given Modify, and nothing is given full control.
    ''' </summary>
    Private Sub Security_Set(ByVal pObject As String, Optional ByVal pRights As FileSystemRights = FileSystemRights.ReadAndExecute)

        Dim tInfo As DirectorySecurity
        Dim tDinfo As DirectoryInfo

        tDinfo = New DirectoryInfo(pObject)

        ' Only PlatformNotSupportedException is absorbed here. Any other failure propagates to the
        ' caller's handler.
        Try
            tInfo = tDinfo.GetAccessControl
        Catch ex As PlatformNotSupportedException
            Exit Sub
        End Try
        ' The rule grants the rights to Everyone (WorldSid) as an Allow entry. NoPropagateInherit
        ' passes it only to the folder's immediate children, not to deeper levels.
        tInfo.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), pRights, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))

        'COMMENT OUT FOLLOWING LINE TO DISABLE SETTING
        tDinfo.SetAccessControl(tInfo)

    End Sub


    Private Sub cmdConfig_Click(sender As Object, e As EventArgs) Handles cmdConfig.Click

        Dim tFrm As New frmAdvanced
        tFrm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Enter in the password box starts sign-in. That handler ignores its sender and event
    ''' arguments.
    ''' </summary>
    Private Sub txtPassword_KeyUp(sender As Object, e As KeyEventArgs) Handles txtPassword.KeyUp
        If e.KeyCode = Keys.Enter Then
            cmdSignIn_Click(Nothing, Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Takes the first ';' segment of the connection string and removes "server=" in exactly that
    ''' case. The host is split from the port at the comma. Example: "server=hostA,1444;database=x"
    ''' probes hostA:1444, and "server=hostA;…" probes the default 1433.
    ''' </summary>
    Private Function PortOpen(pCNN As String) As Boolean

        Dim tResult As Boolean
        Dim tServer As String
        Dim tHost As String
        Dim tPort As String
        Dim tIndex As Integer

        If pCNN = "" Then
            Return False
        End If

        tResult = False

        tServer = Split(pCNN, ";")(0)
        tServer = tServer.Replace("server=", "")

        Try
            tIndex = InStr(tServer, ",")

            If tIndex > 0 Then
                tHost = Mid(tServer, 1, tIndex - 1)
                tPort = Mid(tServer, tIndex + 1)

            Else
                tHost = tServer
                tPort = "1433"

            End If

            ' A connection that does not finish within one second counts as closed. A refused
            ' connection completes the wait, but EndConnect then raises SocketException, which
            ' returns False. A port that is not a number fails in CInt and is not caught here.
            Using tClient As New TcpClient()
                Dim tResults As IAsyncResult = tClient.BeginConnect(tHost, CInt(tPort), Nothing, Nothing)
                Dim tSuccess As Boolean = tResults.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(1))

                If Not tSuccess Then
                    Return False
                Else
                    tClient.EndConnect(tResults)
                    Return True
                End If

            End Using

        Catch ex As SocketException
            Return False

        End Try

        Return tResult

    End Function

    Private Sub chkShowPW_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPW.CheckedChanged

        If chkShowPW.Checked = True Then
            txtPassword.PasswordChar = ""
        Else
            txtPassword.PasswordChar = "•"

        End If

        txtPassword.Focus()

    End Sub

    ''' <summary>
    ''' The timer disables itself on the first tick so focus is set only once. The user box gets
    ''' focus while it is empty, and the password box gets it otherwise.
    ''' </summary>
    Private Sub timFocus_Tick(sender As Object, e As EventArgs) Handles timFocus.Tick

        timFocus.Enabled = False
        If txtUserID.Text = "" Then
            txtUserID.Focus()
            txtUserID.CustomPaint()
        Else
            txtPassword.Focus()
            txtPassword.CustomPaint()
        End If

    End Sub


End Class
