' Searches the Spotify Web API for tracks by title and turns each JSON reply into the nested
' classes declared here. Search stores the title and resets the paging offset, and SearchMore
' moves the offset on by 20. Both then go through SearchSongs, which gets a fresh
' client-credentials token, sends the query and replaces AllTracks. Failures come back as False or
' an empty string rather than as exceptions, and AllTracks keeps its last good value. AlbumPicture
' builds an image source from a URL, and ScriptInterface relays a preview-ended call through a
' shared event.
Imports System.Net
Imports System.IO
Imports Xamarin.Forms

''' <summary>
''' ClientID and ClientSecret must be set before any search, because every request builds its token
''' from them.
''' </summary>
Public Class SpotifySearch
    Public ClientID As String
    Public ClientSecret As String
    ''' <summary>
    ''' Each successful SearchSongs replaces this object as a whole, so a SearchMore page does not
    ''' add to the page before it.
    ''' </summary>
    Public AllTracks As TrackInfoObject
    ''' <summary>
    ''' These events are Shared, so raising one reaches handlers attached through any instance.
    ''' </summary>
    Public Shared Event SongPreviewFinished()
    Public Shared Event ErrorStatus(ByVal sMessage As String)
    Private mwbPlayer As New WebView
    Private mbSongPreviewPlaying As Boolean = False
    ''' <summary>
    ''' Search sets this back to 0 and SearchMore adds 20 to it. It is appended to the query as the
    ''' result offset.
    ''' </summary>
    Private miOffSetSearch As Integer = 0
    Private msTitleSearch As String = String.Empty

    ''' <summary>
    ''' Marked COM-visible. SongPreviewEnded only raises the shared SongPreviewFinished event, so
    ''' every listener gets it whichever SpotifySearch it subscribed through.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Class ScriptInterface

        Public Sub New()
        End Sub

        Public Sub SongPreviewEnded()

            RaiseEvent SongPreviewFinished()

        End Sub

    End Class
    Public Sub New()


    End Sub
    Public Sub CriticalError(ByVal ex As Exception)


    End Sub

    ''' <summary>
    ''' Returns Nothing when sURL cannot become an absolute Uri, such as null or relative text,
    ''' because the Uri constructor throws and the exception is caught here.
    ''' </summary>
    Public Function AlbumPicture(ByVal sURL As String) As ImageSource

        Dim obj As ImageSource = Nothing

        Try

            obj = ImageSource.FromUri(New Uri(sURL))

        Catch ex As Exception
            CriticalError(ex)

        End Try

        Return obj


    End Function

    Public Function SearchMore() As Boolean

        Try
            ' The offset is raised before the request and is not rolled back. After Search the
            ' offset is 0, the first SearchMore asks for 20, and if that fails the next one asks
            ' for 40.
            miOffSetSearch += 20
            Return SearchSongs()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Search(ByVal sTitle As String) As Boolean

        Try

            ' Search must run before SearchMore so the title is stored. Resetting the offset
            ' starts again from the first result.
            msTitleSearch = sTitle
            miOffSetSearch = 0
            Return SearchSongs()

        Catch ex As Exception

            Return False

        End Try

    End Function
    Private Function SearchSongs() As Boolean

        ' Stays True unless any step in the request, the read or the deserialization throws.
        Dim blRet As Boolean = True

        Try

            ' The stored title stays as typed and is encoded for each request, so SearchMore sends
            ' the same text and characters such as & # + stay part of the title.
            Dim sTitleQuery As String = Uri.EscapeDataString(msTitleSearch)


            ' The offset is appended as a decimal number. For the title "a b" and offset 20 the
            ' query reads q=a%20b&type=track&offset=20.
            Dim httpWebRequest2 As HttpWebRequest = CType(WebRequest.Create(New Uri("https://api.spotify.com/v1/search?q=" & sTitleQuery & "&type=track&offset=" & miOffSetSearch.ToString)), HttpWebRequest)

            httpWebRequest2.PreAuthenticate = True
            httpWebRequest2.ContentType = "application/json"
            httpWebRequest2.Accept = "application/json"
            ' A new token is fetched for every search, so each search makes two HTTP requests.
            ' When GetAccessToken returns empty, the header carries only "Bearer ".
            httpWebRequest2.Headers(HttpRequestHeader.Authorization) = "Bearer " + GetAccessToken()

            Using wresponse As WebResponse = httpWebRequest2.GetResponse()

                Dim reader = New StreamReader(wresponse.GetResponseStream()).ReadToEnd()

                ' Newtonsoft maps JSON keys onto the nested classes below by property name.
                ' AllTracks is assigned only after a reply was read, so a failed search leaves the
                ' earlier results in place.
                AllTracks = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TrackInfoObject)(reader)
            End Using

        Catch ex As Exception
            blRet = False
        End Try

        Return blRet

    End Function

    ''' <summary>
    ''' The JSON-mapping classes use lower-case names so they match the reply's keys. The look-alike
    ''' ExternalUrls2 to ExternalUrls4 are each used at a different nesting level.
    ''' </summary>
    Public Class ExternalUrls
        Public Property spotify As String
    End Class

    Public Class Artist
        Public Property external_urls As ExternalUrls
        Public Property href As String
        Public Property id As String
        Public Property name As String
        Public Property type As String
        Public Property uri As String
    End Class

    Public Class ExternalUrls2
        Public Property spotify As String
    End Class

    Public Class Image
        Public Property height As Integer
        Public Property url As String
        Public Property width As Integer
    End Class

    Public Class Album
        Public Property album_type As String
        Public Property artists As List(Of Artist)
        Public Property external_urls As ExternalUrls2
        Public Property href As String
        Public Property id As String
        Public Property images As List(Of Image)
        Public Property name As String
        Public Property release_date As String
        Public Property release_date_precision As String
        Public Property total_tracks As Integer
        Public Property type As String
        Public Property uri As String
    End Class

    Public Class ExternalUrls3
        Public Property spotify As String
    End Class

    Public Class Artist2
        Public Property external_urls As ExternalUrls3
        Public Property href As String
        Public Property id As String
        Public Property name As String
        Public Property type As String
        Public Property uri As String
    End Class

    Public Class ExternalIds
        Public Property isrc As String
    End Class

    Public Class ExternalUrls4
        Public Property spotify As String
    End Class

    Public Class Item
        Public Property album As Album
        Public Property artists As List(Of Artist2)
        Public Property disc_number As Integer
        Public Property duration_ms As Integer
        ''' <summary>
        ''' Brackets let the VB keyword serve as the property name so it still matches the
        ''' "explicit" key. [next] below does the same.
        ''' </summary>
        Public Property [explicit] As Boolean
        Public Property external_ids As ExternalIds
        Public Property external_urls As ExternalUrls4
        Public Property href As String
        Public Property id As String
        Public Property is_local As Boolean
        Public Property is_playable As Boolean
        Public Property name As String
        Public Property popularity As Integer
        Public Property preview_url As String
        Public Property track_number As Integer
        Public Property type As String
        Public Property uri As String
    End Class

    Public Class Tracks
        Public Property href As String
        Public Property items As List(Of Item)
        Public Property limit As Integer
        Public Property [next] As String
        Public Property offset As Integer
        ''' <summary>
        ''' Typed Object so that any JSON value, including null, deserializes without a type
        ''' mismatch.
        ''' </summary>
        Public Property previous As Object
        Public Property total As Integer
    End Class

    ''' <summary>
    ''' Root of the search reply. Tracks holds one page of items plus the paging fields limit,
    ''' offset and total.
    ''' </summary>
    Public Class TrackInfoObject
        Public Property tracks As Tracks
    End Class

    ''' <summary>
    ''' Requests a client-credentials token. It posts a form body with Basic authorization made of
    ''' "id:secret" in Base64, and returns the token text or an empty string.
    ''' </summary>
    Private Function GetAccessToken() As String
        Dim sRetVal As String = String.Empty

        Try
            ' Url to get access token to use the spotify web api
            Dim SpotifyAuthToken As String = "https://accounts.spotify.com/api/token"

            Dim sClientId = ClientID
            Dim secret = ClientSecret

            ' build authorization string as documented at Spotify Developer Docs
            Dim authorization = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", sClientId, secret)))
            Dim spotifyAuthTokenRequest = DirectCast(WebRequest.Create(SpotifyAuthToken), HttpWebRequest)

            spotifyAuthTokenRequest.Method = "POST"
            spotifyAuthTokenRequest.ContentType = "application/x-www-form-urlencoded"
            spotifyAuthTokenRequest.Accept = "application/json"

            ' add authorization header as documented at Spotify Developer Docs
            spotifyAuthTokenRequest.Headers.Add("Authorization", "Basic " & authorization)

            Dim grantType = "grant_type=client_credentials"

            Dim data = System.Text.Encoding.ASCII.GetBytes(grantType)
            ' HttpWebRequest needs the body length set before the request stream is opened and
            ' written.
            spotifyAuthTokenRequest.ContentLength = data.Length
            Using requestStream = spotifyAuthTokenRequest.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
            End Using

            Dim responseContent As String = String.Empty
            Using responseStream = DirectCast(spotifyAuthTokenRequest.GetResponse(), HttpWebResponse).GetResponseStream
                Using responseReader = New StreamReader(responseStream, Text.Encoding.UTF8)
                    responseContent = responseReader.ReadToEnd
                End Using
            End Using

            ' Drops the first 17 characters and keeps the text up to the next double quote,
            ' Chr(34). If the reply is shorter or has no quote, Substring throws
            ' ArgumentOutOfRangeException. That is not a WebException, so it leaves this method
            ' and SearchSongs' catch turns it into False.
            responseContent = responseContent.Substring(17)
            responseContent = responseContent.Substring(0, responseContent.IndexOf(Chr(34)))
            sRetVal = responseContent

        Catch webEx As WebException

            ' A failure with no reply, such as no network, has nothing to print.
            If webEx.Response IsNot Nothing Then
                Using reader = New StreamReader(webEx.Response.GetResponseStream())
                    Console.WriteLine(reader.ReadToEnd())
                End Using
            End If

        End Try

        ' Empty whenever a WebException was caught, because the error body only goes to the
        ' console.
        Return sRetVal

    End Function

    ''' <summary>
    ''' Sends the same token request as GetAccessToken and cuts the token out of the reply the same
    ''' way, inside the reader block. It returns an empty string on a WebException.
    ''' </summary>
    Public Function GetAccessToken2() As String

        Dim SpotifyAuthToken As String = "https://accounts.spotify.com/api/token"
        Dim authorization = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(String.Format("{0}:{1}", ClientID, ClientSecret)))
        Dim responseContent As String = String.Empty

        Try

            Dim spotifyAuthTokenRequest = DirectCast(WebRequest.Create(SpotifyAuthToken), HttpWebRequest)

            spotifyAuthTokenRequest.Method = "POST"
            spotifyAuthTokenRequest.ContentType = "application/x-www-form-urlencoded"
            spotifyAuthTokenRequest.Accept = "application/json"
            spotifyAuthTokenRequest.Headers.Add("Authorization", "Basic " & authorization)

            ' The service takes the grant in a form body, as GetAccessToken sends it.
            Dim data = System.Text.Encoding.ASCII.GetBytes("grant_type=client_credentials")
            spotifyAuthTokenRequest.ContentLength = data.Length
            Using requestStream = spotifyAuthTokenRequest.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
            End Using

            Dim spotifyAuthTokenResponse As HttpWebResponse = DirectCast(spotifyAuthTokenRequest.GetResponse(), HttpWebResponse)

            Using response As WebResponse = spotifyAuthTokenRequest.GetResponse()
                Using responseReader = New StreamReader(response.GetResponseStream())
                    responseContent = responseReader.ReadToEnd()
                    responseContent = responseContent.Substring(17)
                    responseContent = responseContent.Substring(0, responseContent.IndexOf(Chr(34)))
                End Using
            End Using

        Catch webEx As WebException

            ' The error body is only printed. The caller still receives the empty responseContent.
            If webEx.Response IsNot Nothing Then
                Using reader = New StreamReader(webEx.Response.GetResponseStream())
                    Console.WriteLine(reader.ReadToEnd())
                End Using
            End If

        End Try

        Return responseContent

    End Function
End Class
