Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Namespace XNetSimple

    ''' <summary>
    ''' Signs a user in at the XNet sign-in address. The answer to a sign-in without a location
    ''' may be the user's locations; the answer with one is a token.
    ''' </summary>
    Public Class XNetSimpleLoginManager

        ''' <summary>
        ''' ResponseModel holds a MessageModel when the status is not OK or no answer came at all.
        ''' It holds a TokenModel when an OK answer has a "Token" key, and a SelectLocationModel for
        ''' any other OK answer, so callers have to test its type.
        ''' </summary>
        Public Class HttpResponseModel
            Public Property StatusCode As HttpStatusCode
            Public Property ResponseModel As Object
        End Class

        Public Class MessageModel
            Public Property Message As String
        End Class

        Public Class TokenModel
            Public Property Token As String
        End Class

        Public Class SelectLocationModel
            Public Property SelectLocation As List(Of LocationDataModel)
        End Class

        Public Class LocationDataModel
            Public Property Nav_Id As String
            Public Property Name As String
        End Class

        ''' <summary>
        ''' Set once by the constructor; every call posts to this address.
        ''' </summary>
        Private _URL As String

        Public Sub New(pURL As String)
            _URL = pURL
        End Sub

        ''' <summary>
        ''' All five values go out as one JSON object, whether or not they are empty. An empty
        ''' pLocationId may therefore get the location list back instead of a token.
        ''' </summary>
        Public Function AuthenticateUser(pClientId As String, pClientSecret As String, pUserName As String, pPassword As String, pLocationId As String) As HttpResponseModel

            ' The same serializer builds the request body and reads the answer.
            Dim tSerializer As New JavaScriptSerializer
            Dim tBody As Byte() = Encoding.UTF8.GetBytes(tSerializer.Serialize(New Dictionary(Of String, String) From {
                {"ClientId", pClientId}, {"ClientSecret", pClientSecret}, {"UserName", pUserName},
                {"Password", pPassword}, {"LocationId", pLocationId}}))
            Dim tRequest As HttpWebRequest = CType(WebRequest.Create(_URL), HttpWebRequest)
            Dim tResponse As HttpWebResponse
            Dim tJson As String

            tRequest.Method = "POST"
            tRequest.ContentType = "application/json"
            tRequest.Accept = "application/json"

            Try
                Using tStream As Stream = tRequest.GetRequestStream()
                    tStream.Write(tBody, 0, tBody.Length)
                End Using
                tResponse = CType(tRequest.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                tResponse = CType(ex.Response, HttpWebResponse)
            Catch ex As WebException
                Return New HttpResponseModel With {.StatusCode = HttpStatusCode.ServiceUnavailable, .ResponseModel = New MessageModel With {.Message = ex.Message}}
            End Try

            Using tResponse
                Using tReader As New StreamReader(tResponse.GetResponseStream())
                    tJson = tReader.ReadToEnd()
                End Using

                Dim tResult As New HttpResponseModel With {.StatusCode = tResponse.StatusCode}
                If tResponse.StatusCode <> HttpStatusCode.OK Then
                    tResult.ResponseModel = tSerializer.Deserialize(Of MessageModel)(tJson)
                ElseIf tSerializer.Deserialize(Of Dictionary(Of String, Object))(tJson).ContainsKey("Token") Then
                    tResult.ResponseModel = tSerializer.Deserialize(Of TokenModel)(tJson)
                Else
                    tResult.ResponseModel = tSerializer.Deserialize(Of SelectLocationModel)(tJson)
                End If
                Return tResult
            End Using

        End Function

    End Class

End Namespace
