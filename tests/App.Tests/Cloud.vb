' Sends HTTP requests to the local port that StandIn exposes, to sign in with email and password,
' change database paths, and call the releaseEndPoint function. Each request blocks on its async
' result so the tests stay synchronous. IdToken's result is what Write takes as its auth parameter
' and ReleaseEndPoint sends as a bearer token. Now gives timestamps for JSON written into the
' database.
Imports System.Net.Http
Imports System.Text

''' <summary>
''' Changes the stand-in's database through the Realtime Database REST protocol, as another client
''' or a Core would.
''' </summary>
Public Module Cloud

    ''' <summary>
    ''' One client is shared by every call in the module.
    ''' </summary>
    Private ReadOnly Http As New HttpClient()
    Private ReadOnly BaseUrl As String = $"http://127.0.0.1:{StandIn.FirebasePort}/"

    Public Function IdToken(email As String, password As String) As String
        ' Built by interpolation with no escaping, so the email and password must not contain
        ' quotes or backslashes.
        Dim body = $"{{""email"":""{email}"",""password"":""{password}"",""returnSecureToken"":true}}"
        Dim answer = Http.PostAsync(BaseUrl & "identitytoolkit.googleapis.com/v1/accounts:signInWithPassword", New StringContent(body, Encoding.UTF8, "application/json")).Result
        Dim text = answer.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
        ' A regex, not a JSON parser, picks the token out; with no idToken field the group is
        ' empty and an empty string is returned.
        Return System.Text.RegularExpressions.Regex.Match(text, """idToken""\s*:\s*""([^""]+)""").Groups(1).Value
    End Function

    Public Sub Write(method As String, path As String, json As String, token As String)
        ' The path gets ".json" and the token as the auth query parameter, e.g. PATCH
        ' "systems/uInstaller/sysIns2" goes to that path plus ".json?auth=" and the token.
        Dim request As New HttpRequestMessage(New HttpMethod(method), $"{BaseUrl}{path}.json?auth={token}")
        ' Passing Nothing sends the request with no body.
        If json IsNot Nothing Then request.Content = New StringContent(json, Encoding.UTF8, "application/json")
        Http.SendAsync(request).Result.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>
    ''' Second precision in UTC; K writes Z for a UTC time, and minutesAgo 5 gives the time five
    ''' minutes before now.
    ''' </summary>
    Public Function Now(Optional minutesAgo As Integer = 0) As String
        Return DateTime.UtcNow.AddMinutes(-minutesAgo).ToString("yyyy-MM-ddTHH:mm:ssK", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module

Public Module CloudFunctions

    ''' <summary>
    ''' Calls the releaseEndPoint function as a client signed in with the given token would, and
    ''' returns its success flag.
    ''' </summary>
    Public Function ReleaseEndPoint(coreId As String, session As String, token As String) As Boolean
        Using http As New Net.Http.HttpClient()
            Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, $"http://127.0.0.1:{StandIn.FirebasePort}/functions/releaseEndPoint")
            request.Headers.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", token)
            ' The arguments are wrapped in a "data" object, as a callable function expects.
            request.Content = New Net.Http.StringContent($"{{""data"":{{""coreId"":""{coreId}"",""token"":""{session}""}}}}", Text.Encoding.UTF8, "application/json")
            ' The status code is not checked. Spaces are removed so both spacings of the success
            ' field match, and any other reply counts as False.
            Return http.SendAsync(request).Result.Content.ReadAsStringAsync().Result.Replace(" ", "").Contains("""success"":true")
        End Using
    End Function

End Module
