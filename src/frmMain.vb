Imports System.IO
Imports System.Net
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports IWshRuntimeLibrary

Public Class frmMain

    ''' <summary>
    ''' The base address is read from an environment variable when one is set, otherwise the
    ''' built-in address is used. The request builders append relative paths such as "authapi/token"
    ''' straight onto it, so any override must end with a slash.
    ''' </summary>
    Private _URL As String = If(Environment.GetEnvironmentVariable("MELLAFEN_URL"), "https://webservices2.mellafen.example/")

    ''' <summary>
    ''' Publishes this form and sets the shared base folder under the machine-wide application-data
    ''' directory. Every path that cmdLaunch_Click builds starts from gFolder, so this must run
    ''' before sign-in.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load

        cFrmMain = Me

        cErrCtl.gMode = ""

        gFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Mellafen"

    End Sub

    ''' <summary>
    ''' Runs the whole sign-in in order: check the inputs, get a connection string from the web
    ''' service, lay out the folders, unpack the two programs and their Start Menu shortcuts, write
    ''' the INI, start the loader, then close this form. Each step returns early on failure, so
    ''' nothing is installed or launched until sign-in succeeds.
    ''' </summary>
    Private Sub cmdLaunch_Click(sender As Object, e As EventArgs) Handles cmdLaunch.Click

        Dim lcCNN As String
        Dim lcFolder As String
        Dim lcFile As String
        Dim lbExists As Boolean

        Dim lcServer As String

        Dim lcResource As String

        lblError.Text = ""
        lblError.Visible = False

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

        lcCNN = GetCNNString(txtUserID.Text, txtPassword.Text)

        ' GetAPIToken may already have shown a specific message such as an incorrect password. The
        ' generic text is used only when no message is visible yet, so a more precise one is not
        ' overwritten.
        If lcCNN = "" Then
            If lblError.Visible = False Then
                lblError.Text = "Unable to sign in. Please try again."
                lblError.Visible = True
            End If
            Exit Sub
        End If

        'Confirm folder structure 
        lcFolder = gFolder
        ' Each folder is checked and created on its own so that it gets its own permission rule.
        ' The install folders get read-and-execute for everyone, while Bin and its CACHE get
        ' Modify because they are written to at run time.
        If Not Directory.Exists(lcFolder) Then
            Directory.CreateDirectory(lcFolder)
            Security_Set(lcFolder)
        End If

        lcFolder = gFolder & "\Navigator"
        If Not Directory.Exists(lcFolder) Then
            Directory.CreateDirectory(lcFolder)
            Security_Set(lcFolder)
        End If

        lcFolder = gFolder & "\Bin"
        If Not Directory.Exists(lcFolder) Then
            Directory.CreateDirectory(lcFolder)
            Security_Set(lcFolder, FileSystemRights.Modify)
        End If

        lcFolder = gFolder & "\Bin\CACHE"
        If Not Directory.Exists(lcFolder) Then
            Directory.CreateDirectory(lcFolder)
            Security_Set(lcFolder, FileSystemRights.Modify)
        End If

        ' The programs are unpacked only when missing, so a copy already on disk is left as it is
        ' and not replaced by the embedded one.
        lcFile = gFolder & "\Navigator\LORLEVONavLoader3.exe"

        'Extract from resources to navigator folder if not exist
        If Not File.Exists(lcFile) Then

            Dim lcBinaryData As Byte() = My.Resources.LORLEVONavLoader3

            'Stream to write the file
            Dim lcWriteStream As FileStream = New FileStream(lcFile, FileMode.OpenOrCreate, FileAccess.Write)
            ' UBound is the last index, so UBound + 1 equals the array length and the whole
            ' resource is written.
            lcWriteStream.Write(lcBinaryData, 0, UBound(lcBinaryData) + 1)
            lcWriteStream.Close()

            Security_Set(lcFile)
        End If

        'Confirm short cut if not there
        lbExists = File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu) & "\LORLEVONavLoader3.lnk")
        If lbExists = False Then
            CreateShortCutOnStartMenu(gFolder & "\Navigator\LORLEVONavLoader3.exe", "LORLEVONavLoader3.lnk")
        End If

        'Extract from resources to navigator folder if not exist
        lcFile = gFolder & "\Navigator\LORLEVOConnection3.exe"
        If Not File.Exists(lcFile) Then
            Dim lcBinaryData As Byte() = My.Resources.LORLEVOConnection3

            'Stream to write the file
            Dim lcWriteStream As FileStream = New FileStream(lcFile, FileMode.OpenOrCreate, FileAccess.Write)
            lcWriteStream.Write(lcBinaryData, 0, UBound(lcBinaryData) + 1)
            lcWriteStream.Close()

            Security_Set(lcFile)
        End If

        'Confirm short cut if not there
        lbExists = File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu) & "\LORLEVOConnection3.lnk")
        If lbExists = False Then
            CreateShortCutOnStartMenu(gFolder & "\Navigator\LORLEVOConnection3.exe", "LORLEVOConnection3.lnk")
        End If

        ' Confirm INI File 
        lcFile = gFolder & "\Navigator\Mellafen.INI"
        ' A new INI holds only the section header; the keys are filled in below on every run, so
        ' the stored connection string is refreshed at each sign-in.
        If Not File.Exists(lcFile) Then
            ' Create a file to write to.
            Dim sw As StreamWriter = File.CreateText(lcFile)
            sw.WriteLine("[MELLAFEN]")
            sw.Flush()
            sw.Close()
            Security_Set(lcFile, FileSystemRights.Modify)
        End If

        'Update the launcher ini file
        cINI.LoadFile(lcFile, False)
        ' Encryption is switched on before any value is changed or saved.
        cINI.Encrypt = True

        'UPDATE RESOURCE GET SECTION
        cINI.Change("MELLAFEN", "CNN", lcCNN)
        cINI.Change("MELLAFEN", "LOCALBIN", gFolder & "\Bin\")
        cINI.Change("MELLAFEN", "MULTISESSION", "YES")

        lbExists = False
        lcResource = cINI.Find("CNNS", "SERVER", "", False)
        ' Walks every SERVER entry in the CNNS section until the reader returns the "NOT FOUND"
        ' marker, comparing case-insensitively. "LAUNCHER" is added only when no match was seen,
        ' so repeated sign-ins do not add duplicate entries.
        Do While lcResource <> "NOT FOUND"
            If UCase(lcResource) = Trim(UCase("LAUNCHER")) Then
                lbExists = True
            End If
            lcResource = cINI.ReadEqual("CNNS", "SERVER")
        Loop

        If lbExists = False Then
            cINI.Add("CNNS", "SERVER", Trim("LAUNCHER"))
        End If

        ' The connection string is written both to the main section and to the section named by
        ' the LAUNCHER server entry.
        cINI.Change("LAUNCHER", "CNN", lcCNN)

        cINI.Save("")


        'Run the launcher
        lcServer = gFolder & "\Navigator\LORLEVONavLoader3.exe"

        Dim lcCommand As String
        Dim lcParm As String

        'Call Driver
        lcCommand = lcServer

        'Build command line string
        lcParm = ""
        ' The user ID and password go to the loader as -u= and -p= arguments, each passed through
        ' QuoteArgument first.
        lcParm = lcParm & "-u=" & QuoteArgument(txtUserID.Text) & " -p=" & QuoteArgument(txtPassword.Text)

        Dim oProcessInfo As New ProcessStartInfo With {
             .FileName = lcCommand,
             .Arguments = lcParm
         }

        Process.Start(oProcessInfo)


        ' Close the launcher
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns an empty string when no token is obtained; otherwise it returns whatever
    ''' GetConnectionString produces, which is also empty on failure. The caller treats an empty
    ''' result as a failed sign-in.
    ''' </summary>
    Private Function GetCNNString(pUserID As String, pPassword As String) As String

        Dim lcReturn As String = "server=dev.mellafen.example;database=SMXBASE;User ID=<db-user>;Password=<db-password>"
        Dim lcToken As String

        lcToken = GetAPIToken(pUserID, pPassword)

        If lcToken = "" Then
            lcReturn = ""
        Else
            lcReturn = GetConnectionString(lcToken)

        End If


        Return lcReturn

    End Function

    ''' <summary>
    ''' Builds and sends the token request. A 200 response is read into a token. A 400 response sets
    ''' the error label itself: a specific message when the body contains the incorrect-credentials
    ''' text, otherwise "Login unsuccessful." Any other failure returns an empty string and leaves
    ''' the label hidden.
    ''' </summary>
    Private Function GetAPIToken(pUserID As String, pPassword As String) As String

        Dim loRequest As HttpWebRequest = Nothing
        Dim loResponse As HttpWebResponse

        Dim lcToken As String = ""

        loRequest = BuildTokenRequest(pUserID, pPassword)

        If Not loRequest Is Nothing Then
            Try
                loResponse = loRequest.GetResponse

                Using loResponse
                    If loResponse.StatusCode = HttpStatusCode.OK Then
                        lcToken = GetTokenFromResponse(ParseResponse(loResponse))
                    End If
                End Using

            Catch ex As WebException

                Using loErrorResponse As HttpWebResponse = ex.Response
                    If loErrorResponse IsNot Nothing AndAlso loErrorResponse.StatusCode = HttpStatusCode.BadRequest Then
                        Using loStream As Stream = loErrorResponse.GetResponseStream
                            Using lcStreamReader As StreamReader = New StreamReader(loStream)
                                If InStr(lcStreamReader.ReadToEnd, "The user name or password is incorrect.") > 0 Then
                                    lblError.Text = "The user name or password is incorrect."
                                    lblError.Visible = True
                                Else
                                    lblError.Text = "Login unsuccessful."
                                    lblError.Visible = True
                                End If
                            End Using
                        End Using
                    End If
                End Using


            Catch ex As Exception
                lcToken = ""

            End Try

        End If

        loRequest = Nothing

        Return lcToken

    End Function
    ''' <summary>
    ''' Reads the key/value rows from ParseJsonResponse and returns the value of the access_token
    ''' key, matched without regard to case. If that key appears more than once, the last value
    ''' wins. The "INVALID" marker from ParseResponse gives an empty token.
    ''' </summary>
    Private Function GetTokenFromResponse(pJSON As String) As String

        Dim aJson As Array
        Dim lcToken As String = ""
        Dim llptr As Integer

        If pJSON = "INVALID" Then
            Return lcToken
        End If

        aJson = ParseJsonResponse(pJSON)

        For llptr = aJson.GetLowerBound(0) To aJson.GetUpperBound(0)
            If UCase(aJson(llptr, 0)) = "ACCESS_TOKEN" Then
                lcToken = aJson(llptr, 1)
            End If
        Next

        Return lcToken

    End Function

    ''' <summary>
    ''' An HTTP error status raises WebException, and its response is picked up here so the status
    ''' can be checked the same way. Only a 200 response yields a connection string; any other
    ''' status, or no response at all, gives an empty string.
    ''' </summary>
    Private Function GetConnectionString(pToken As String) As String

        Dim loRequest As HttpWebRequest = Nothing
        Dim loResponse As HttpWebResponse

        Dim lcConnectionString As String = ""

        loRequest = BuildGetConnectionStringRequest(pToken)

        If Not loRequest Is Nothing Then
            Try
                loResponse = loRequest.GetResponse
            Catch ex As WebException
                loResponse = ex.Response
            End Try


            If Not loResponse Is Nothing Then
                If loResponse.StatusCode = HttpStatusCode.OK Then
                    lcConnectionString = GetConnectionStringFromResponse(ParseResponse(loResponse))
                Else
                    lcConnectionString = ""
                End If
                loResponse.Close()
            End If
        End If

        loResponse = Nothing
        loRequest = Nothing

        Return lcConnectionString

    End Function

    ''' <summary>
    ''' The service returns the connection string as a quoted JSON string, so stripping the quotes
    ''' leaves the raw value. For example, the body "server=x;database=y" with its surrounding
    ''' quotes becomes server=x;database=y.
    ''' </summary>
    Private Function GetConnectionStringFromResponse(pConnectionString As String) As String

        Return pConnectionString.Replace("""", "")

    End Function
    ''' <summary>
    ''' Reads the whole response body. If reading fails, it returns the marker "INVALID", which
    ''' GetTokenFromResponse checks for.
    ''' </summary>
    Private Function ParseResponse(pResponse As HttpWebResponse) As String

        Dim loStreamReader As StreamReader = Nothing
        Dim lcResponse As String

        Try
            loStreamReader = New StreamReader(pResponse.GetResponseStream)
            lcResponse = loStreamReader.ReadToEnd
        Catch ex As Exception
            lcResponse = "INVALID"
        End Try

        If Not loStreamReader Is Nothing Then
            loStreamReader.Dispose()
        End If

        Return lcResponse

    End Function

    ''' <summary>
    ''' A flat split of a one-level JSON object into an n-by-2 array of key and value. For example,
    ''' {"access_token": "abc", "token_type": "bearer"} is stripped of braces, quotes, line breaks
    ''' and spaces to access_token:abc,token_type:bearer, which gives two rows. Values therefore
    ''' lose their spaces, and commas inside a value would split it.
    ''' </summary>
    Private Function ParseJsonResponse(pResponse As String) As Array

        Dim aReturn(0, 0) As String
        Dim aJSON As Array
        Dim llptr As Integer = 0

        pResponse = Replace(pResponse, "{", "")
        pResponse = Replace(pResponse, "}", "")
        pResponse = Replace(pResponse, vbCrLf, "")
        pResponse = Replace(pResponse, vbCr, "")
        pResponse = Replace(pResponse, vbLf, "")
        pResponse = Replace(pResponse, """", "")
        pResponse = Replace(pResponse, " ", "")

        aJSON = Split(pResponse, ",")
        ReDim aReturn(aJSON.Length - 1, 1)

        For Each ljson As String In aJSON
            aReturn(llptr, 0) = Split(ljson, ":")(0)
            ' Only the "key:" prefix is removed rather than splitting on every colon, so a value
            ' containing colons stays whole. For example, t:12:30 gives the value 12:30.
            aReturn(llptr, 1) = Replace(ljson, Split(ljson, ":")(0) & ":", "")
            llptr = llptr + 1
        Next

        Return aReturn

    End Function

    ''' <summary>
    ''' Prepares the password-grant POST and writes its body, so the caller only has to call
    ''' GetResponse. A failure raised while building or writing is retried. With lnCount starting at
    ''' 3, that allows four attempts before Nothing is returned.
    ''' </summary>
    Private Function BuildTokenRequest(pUserID As String, pPassword As String) As HttpWebRequest

        Dim loRequest As HttpWebRequest

        Dim lcUrl As String
        Dim lcContent As String
        Dim lnCount As Integer = 3

        Dim larrData As Byte() = Nothing
        Dim loStream As Stream = Nothing

        lcUrl = _URL & "authapi/token"
        ' The user ID and password are URL-encoded so that characters such as & or = cannot break
        ' the form fields.
        lcContent = "username=" & WebUtility.UrlEncode(pUserID) & "&password=" & WebUtility.UrlEncode(pPassword) & "&grant_type=password&client_id=<client-id>&client_secret=<client-secret>"

        Do

            Try

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 'Need to specify this to ensure that a connection is made

                loRequest = WebRequest.Create(lcUrl)
                loRequest.AllowWriteStreamBuffering = False
                loRequest.Method = "POST"
                loRequest.ContentType = "application/json"

                larrData = System.Text.Encoding.UTF8.GetBytes(lcContent)
                ' Write buffering is off, so the length must be set before GetRequestStream is
                ' called.
                loRequest.ContentLength = larrData.Length

                loStream = loRequest.GetRequestStream
                loStream.Write(larrData, 0, larrData.Length)

                If Not loStream Is Nothing Then
                    loStream.Dispose()
                End If

                Return loRequest

            Catch ex As Exception
                If lnCount > 0 Then
                    larrData = Nothing
                    lnCount = lnCount - 1
                Else
                    Return Nothing
                End If

            End Try

        Loop

    End Function

    ''' <summary>
    ''' Builds the GET request for the connection string with the token as a Bearer header. Like
    ''' BuildTokenRequest, it allows four attempts, but nothing is sent until the caller calls
    ''' GetResponse.
    ''' </summary>
    Private Function BuildGetConnectionStringRequest(pToken As String) As HttpWebRequest

        Dim loRequest As HttpWebRequest
        Dim lcUrl As String
        Dim lnCount As Integer = 3

        Dim lcAuthorization As String

        lcUrl = _URL & "resourceapi/resource/getconnection"
        lcAuthorization = "Bearer " & pToken

        Do

            Try

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 'Need to specify this to ensure that a connection is made

                loRequest = WebRequest.Create(lcUrl)
                loRequest.Method = "GET"
                loRequest.Accept = "application/json"
                loRequest.Headers.Add(HttpRequestHeader.Authorization, lcAuthorization)

                Return loRequest

            Catch ex As Exception
                If lnCount > 0 Then
                    lnCount = lnCount - 1
                Else
                    Return Nothing
                End If

            End Try

        Loop

    End Function

    ''' <summary>
    ''' Creates or overwrites a shortcut named pLink in the current user's Start Menu folder. The
    ''' shortcut's icon is the executable's first icon, and it starts in the executable's own
    ''' folder.
    ''' </summary>
    Public Function CreateShortCutOnStartMenu(pExePath As String, pLink As String) As Boolean

        Dim oShell As WshShell
        Dim oShortCut As WshShortcut
        Dim pShortCutFilename As String

        ' pExePath would be like "C:\MyApplication\MyApp.exe"
        pShortCutFilename = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\" & pLink

        oShell = New WshShell
        oShortCut = CType(oShell.CreateShortcut(pShortCutFilename), WshShortcut)

        oShortCut.TargetPath = pExePath
        ' Run command will be: Normal window = 1, Maximized = 3, Minimized = 7
        oShortCut.WindowStyle = 1
        ' Tooltip description text to display in windows...but not in start menu
        oShortCut.Description = IO.Path.GetFileNameWithoutExtension(pExePath)
        oShortCut.IconLocation = pExePath & ",0"
        oShortCut.WorkingDirectory = IO.Path.GetDirectoryName(pExePath)
        oShortCut.Arguments = ""
        oShortCut.Save()

    End Function

    ''' <summary>
    ''' Every user may read and run what is installed; only what every user's sign-in and navigator
    ''' write (the Bin folders and the INI) is given Modify, and nothing is given full control.
    ''' </summary>
    Private Sub Security_Set(pObject As String, Optional pRights As FileSystemRights = FileSystemRights.ReadAndExecute)

        Dim oDirInfo As New DirectoryInfo(pObject)
        Dim oAcl As DirectorySecurity
        Dim oSID = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

        ' Where ACLs are not supported, the item is left with its default permissions.
        Try
            oAcl = oDirInfo.GetAccessControl
        Catch ex As PlatformNotSupportedException
            Exit Sub
        End Try
        ' The rule is for the World SID, which covers every user. The inherit flags pass it to
        ' files and subfolders, but NoPropagateInherit limits this to immediate children.
        oAcl.AddAccessRule(New FileSystemAccessRule(oSID, pRights, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))

        oDirInfo.SetAccessControl(oAcl)

    End Sub

    Private Sub cmdConfig_Click(sender As Object, e As EventArgs) Handles cmdConfig.Click

        ' The advanced form opens modeless, so this form stays usable.
        Dim oForm As New frmAdvanced
        oForm.Show()

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub

    ''' <summary>
    ''' Pressing Enter in the password box runs the same sign-in as the launch button. The handler
    ''' ignores its sender and event arguments, so passing Nothing is harmless.
    ''' </summary>
    Private Sub txtPassword_KeyUp(sender As Object, e As KeyEventArgs) Handles txtPassword.KeyUp

        If e.KeyCode = Keys.Enter Then
            cmdLaunch_Click(Nothing, Nothing)
        End If

    End Sub
End Class
