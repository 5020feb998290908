' Stand-in for the Mellafen web services, which are not to be had here: a plain sign-in service
' that computes every answer from its request and the data file users.json beside it. In that file
' {PORT} stands for the port the request came in on, so that a connection string can name a port
' that answers. Start: WebServices.exe <port>; it listens on http://localhost:<port>/.
'   POST auth                          XNet sign-in: JSON UserName, Password, LocationId
'   GET  xnet/resource/getconnection   Bearer token of auth: [{Name, CNN}] of the token's location
'   POST authapi/token                 classic sign-in: form fields username and password
'   GET  resourceapi/resource/getconnection   Bearer token of authapi: the user's Connection
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization

Public Module Program

    Public Class DataFile
        Public Property Users As List(Of User)
    End Class

    Public Class User
        Public Property UserName As String
        Public Property Password As String
        Public Property Connection As String
        Public Property Locations As List(Of Location)
    End Class

    Public Class Location
        Public Property Nav_Id As String
        Public Property Name As String
        Public Property Inside As String
        Public Property Outside As String
    End Class

    Private ReadOnly Serializer As New JavaScriptSerializer
    Private Users As List(Of User)
    Private ReadOnly LocationTokens As New Dictionary(Of String, Location)
    Private ReadOnly UserTokens As New Dictionary(Of String, User)

    Sub Main(args As String())
        Start(CInt(args(0)))
        Console.WriteLine("Listening on http://localhost:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Reads the data file and answers requests on a background thread.</summary>
    Public Function Start(pPort As Integer) As HttpListener
        Dim tData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.json")
        Users = Serializer.Deserialize(Of DataFile)(File.ReadAllText(tData)).Users
        Dim tListener As New HttpListener
        tListener.Prefixes.Add("http://localhost:" & pPort & "/")
        tListener.Start()
        Dim tThread As New Thread(Sub()
                                      While tListener.IsListening
                                          Answer(tListener.GetContext())
                                      End While
                                  End Sub) With {.IsBackground = True}
        tThread.Start()
        Return tListener
    End Function

    Private Sub Answer(pContext As HttpListenerContext)
        Dim tRequest As HttpListenerRequest = pContext.Request
        Dim tBody As String
        Using tReader As New StreamReader(tRequest.InputStream)
            tBody = tReader.ReadToEnd()
        End Using
        Dim tPort As String = tRequest.Url.Port.ToString()
        Dim tToken As String = Replace(If(tRequest.Headers("Authorization"), ""), "Bearer ", "")
        Dim tStatus As Integer = 200
        Dim tAnswer As Object

        Select Case tRequest.HttpMethod & " " & tRequest.Url.AbsolutePath
            Case "POST /auth"
                Dim tAsk = Serializer.Deserialize(Of Dictionary(Of String, String))(tBody)
                Dim tUser As User = FindUser(tAsk("UserName"), tAsk("Password"))
                If tUser Is Nothing Then
                    tStatus = 400
                    tAnswer = New With {.Message = "The user name or password is incorrect."}
                ElseIf String.IsNullOrEmpty(tAsk("LocationId")) Then
                    tAnswer = New With {.SelectLocation = tUser.Locations.Select(Function(l) New With {l.Nav_Id, l.Name})}
                Else
                    Dim tLocation As Location = tUser.Locations.FirstOrDefault(Function(l) l.Nav_Id = tAsk("LocationId"))
                    If tLocation Is Nothing Then
                        tStatus = 400
                        tAnswer = New With {.Message = "Unknown location."}
                    Else
                        tAnswer = New With {.Token = NewToken(LocationTokens, tLocation)}
                    End If
                End If

            Case "GET /xnet/resource/getconnection"
                If LocationTokens.ContainsKey(tToken) Then
                    Dim tLocation As Location = LocationTokens(tToken)
                    tAnswer = {New With {.Name = "Inside", .CNN = tLocation.Inside.Replace("{PORT}", tPort)},
                               New With {.Name = "Outside", .CNN = tLocation.Outside.Replace("{PORT}", tPort)}}
                Else
                    tStatus = 401
                    tAnswer = New With {.Message = "Authorization has been denied for this request."}
                End If

            Case "POST /authapi/token"
                Dim tForm = HttpUtility.ParseQueryString(tBody)
                Dim tUser As User = FindUser(tForm("username"), tForm("password"))
                If tUser Is Nothing Then
                    tStatus = 400
                    tAnswer = New With {.error = "invalid_grant", .error_description = "The user name or password is incorrect."}
                Else
                    tAnswer = New With {.access_token = NewToken(UserTokens, tUser), .token_type = "bearer"}
                End If

            Case "GET /resourceapi/resource/getconnection"
                If UserTokens.ContainsKey(tToken) Then
                    tAnswer = UserTokens(tToken).Connection.Replace("{PORT}", tPort)
                Else
                    tStatus = 401
                    tAnswer = New With {.Message = "Authorization has been denied for this request."}
                End If

            Case Else
                tStatus = 404
                tAnswer = New With {.Message = "No such resource."}
        End Select

        Dim tBytes As Byte() = Encoding.UTF8.GetBytes(Serializer.Serialize(tAnswer))
        pContext.Response.StatusCode = tStatus
        pContext.Response.ContentType = "application/json"
        pContext.Response.OutputStream.Write(tBytes, 0, tBytes.Length)
        pContext.Response.Close()
    End Sub

    Private Function FindUser(pUserName As String, pPassword As String) As User
        Return Users.FirstOrDefault(Function(u) u.UserName = pUserName AndAlso u.Password = pPassword)
    End Function

    Private Function NewToken(Of T)(pTokens As Dictionary(Of String, T), pValue As T) As String
        Dim tToken As String = Guid.NewGuid().ToString("N")
        pTokens(tToken) = pValue
        Return tToken
    End Function

End Module
