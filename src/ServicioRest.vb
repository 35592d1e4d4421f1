' Posts the JSON text in JsonRequest to URLServicio and puts the reply body in JsonResponse. A
' caller sets the URL, the body and an optional Token, calls Execute, then checks Err and
' ErrString before reading JsonResponse. No exception leaves Execute; every failure is recorded in
' those two properties instead.
Imports System.Net
Imports System.IO
Imports System.Text
Public Class ServicioRest

    Private _Token As String
    Public Property Token As String
        Get
            Return _Token
        End Get
        Set(ByVal value As String)
            _Token = value
        End Set
    End Property


    Private _URLServicio As String
    Public Property URLServicio As String
        Get
            Return _URLServicio
        End Get
        Set(ByVal value As String)
            _URLServicio = value
        End Set
    End Property


    Private _JsonRequest As String
    Public Property JsonRequest As String
        Get
            Return _JsonRequest
        End Get
        Set(ByVal value As String)
            _JsonRequest = value
        End Set
    End Property


    Private _JsonResponse As String
    Public Property JsonResponse As String
        Get
            Return _JsonResponse
        End Get
        Set(ByVal value As String)
            _JsonResponse = value
        End Set
    End Property

    Private _Err As Boolean
    Public Property Err As Boolean
        Get
            Return _Err
        End Get
        Set(ByVal value As Boolean)
            _Err = value
        End Set
    End Property

    Private _ErrString As String
    Public Property ErrString As String
        Get
            Return _ErrString
        End Get
        Set(ByVal value As String)
            _ErrString = value
        End Set
    End Property


    Public Sub Execute()

        Try
            Dim request = CType(WebRequest.Create(URLServicio), HttpWebRequest)
            request.Method = "POST"
            ' In VB, comparing a string with Nothing treats Nothing as the empty string, so an
            ' empty Token also sends no Authorization header. The value is sent as given, with no
            ' scheme prefix added.
            If Token <> Nothing Then
                request.Headers.Add("Authorization", Token)
            End If

            request.ContentType = "application/json"
            ' With redirects off, a 3xx reply is returned as a response and lands in the error
            ' branch below instead of being followed.
            request.AllowAutoRedirect = False

            ' The body must be written and the stream closed before GetResponse sends the request.
            Using streamWriter = New StreamWriter(request.GetRequestStream())
                streamWriter.Write(JsonRequest)
                streamWriter.Flush()
                streamWriter.Close()
            End Using

            Using response = TryCast(request.GetResponse(), HttpWebResponse)
                ' Only 200 counts as success, so a 201 reply is reported as an error.
                If response.StatusCode = HttpStatusCode.OK Then
                    Using dataStream = response.GetResponseStream()
                        Dim reader = New StreamReader(dataStream, Encoding.UTF8)
                        JsonResponse = reader.ReadToEnd()
                    End Using
                Else
                    Err = True
                    ' CStr on the status enum yields its number, so a redirect gives text such as
                    ' "302: Found".
                    ErrString = CStr(response.StatusCode) & ": " + response.StatusDescription
                End If
            End Using

        Catch ex As Exception
            ' GetResponse throws on 4xx and 5xx replies and on network failures. Those cases keep
            ' only the exception message here, not the status code.
            Err = True
            ErrString = ex.Message
        End Try

    End Sub

End Class
