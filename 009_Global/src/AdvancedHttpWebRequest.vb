Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Contenedor de HttpWebRequest que permite un acceso directo a encabezados, tipo y longitud del contenido y tiempo de espera.
''' </summary>
Public Class AdvancedHttpWebRequest
    Private _WebRequest As HttpWebRequest
    Private Content As Byte() = Nothing
    Private _AllowedRedirections As Integer = 5

    ''' <summary>
    ''' HttpWebRequest interno
    ''' </summary>
    Public ReadOnly Property Base As HttpWebRequest
        Get
            Return _WebRequest
        End Get
    End Property

    Public Sub New(url As String, Optional ByVal method As String = "GET", Optional acceptEncoding As String = "gzip, deflate")
        _WebRequest = WebRequest.CreateHttp(url)
        _WebRequest.Method = method
        ' Redirects are followed by GetResponse instead of the framework, so it can count them and
        ' drop Authorization and Cookie when the server changes.
        _WebRequest.AllowAutoRedirect = False
        ' Passing Nothing or an empty string sends no Accept-Encoding, and the server is then
        ' expected to answer uncompressed.
        If Not String.IsNullOrEmpty(acceptEncoding) Then
            Me("Accept-Encoding") = acceptEncoding
            'Not forcing accept-encoding, as we want Microsoft Azure Websites to allow CORS requests (by not sending them an uknown Accept-Encoding)
        End If
    End Sub

    ''' <summary>
    ''' Obtiene o establece el verbo HTTP usado en el HttpWebRequest.
    ''' </summary>
    Public Property Method As String
        Get
            Return _WebRequest.Method
        End Get
        Set(value As String)
            _WebRequest.Method = value
        End Set
    End Property

    ''' <summary>
    ''' Obtiene o establece el tiempo de espera de respuesta del HttpWebRequest.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return _WebRequest.Timeout
        End Get
        Set(value As Integer)
            _WebRequest.Timeout = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Base?.Address?.ToString()
    End Function

    ''' <summary>
    ''' Obtiene o establece un encabezado HTTP.
    ''' </summary>
    Default Public Property Headers(ByVal key As String) As String
        Get
            Return _WebRequest.Headers(key)
        End Get
        Set(value As String)
            ' Restricted headers must go through their typed properties because
            ' WebHeaderCollection.Set throws for them. The key is matched lower-cased and trimmed.
            Select Case key.ToLower().Trim()
                Case "accept"
                    _WebRequest.Accept = value
                Case "connection"
                    ' The match is case-sensitive, and only "Keep-Alive" maps to KeepAlive,
                    ' because the Connection property rejects keep-alive and close values.
                    If value = "Keep-Alive" Then
                        _WebRequest.KeepAlive = True
                    Else
                        _WebRequest.Connection = value
                    End If
                Case "content-length"
                    ' CLng and CDate throw on text they cannot convert, so a bad value fails here,
                    ' not at send time.
                    _WebRequest.ContentLength = CLng(value)
                Case "content-type"
                    _WebRequest.ContentType = value
                Case "expect"
                    _WebRequest.Expect = value
                Case "date"
                    _WebRequest.Date = CDate(value)
                Case "host"
                    _WebRequest.Host = value
                ' The bare words "if", "modified" and "since" are accepted as aliases of
                ' If-Modified-Since.
                Case "if-modified-since", "if", "modified", "since"
                    _WebRequest.IfModifiedSince = CDate(value)
                Case "range"
                    Dim longValue As Long
                    ' A plain number becomes a single-bound range. "500" gives bytes=500- and
                    ' "-500" gives the last 500 bytes.
                    If Long.TryParse(value, longValue) Then
                        _WebRequest.AddRange(longValue)
                    Else
                        Dim rangeSpecifier As String = Nothing
                        'Si dice "bytes=32-" ó "items=7-"
                        Dim m = Regex.Match(value.Trim(), "^(\w+)=(.*)")
                        If m.Success Then
                            rangeSpecifier = m.Groups.Item(1).Value
                            value = m.Groups.Item(2).Value
                        End If
                        Dim parts = value.Split(","c)
                        For Each item In parts
                            ' Group 4 is the start, group 5 the optional end, and group 6 a lone
                            ' number that may be negative. "0-99" gives AddRange(0,99), "200-"
                            ' gives AddRange(200) and "-50" gives AddRange(-50). Items that do not
                            ' match are skipped without error.
                            Dim deconstructedInTuple = Regex.Match(item.Trim(), "^((((\d+)-)(\d+)?)|(-?\d+))")
                            If deconstructedInTuple.Success Then
                                If deconstructedInTuple.Groups.Item(4).Success Then
                                    If deconstructedInTuple.Groups.Item(5).Success Then
                                        If rangeSpecifier Is Nothing Then
                                            _WebRequest.AddRange(CLng(deconstructedInTuple.Groups.Item(4).Value), CLng(deconstructedInTuple.Groups.Item(5).Value))
                                        Else
                                            _WebRequest.AddRange(rangeSpecifier, CLng(deconstructedInTuple.Groups.Item(4).Value), CLng(deconstructedInTuple.Groups.Item(5).Value))
                                        End If
                                    Else
                                        If rangeSpecifier Is Nothing Then
                                            _WebRequest.AddRange(CLng(deconstructedInTuple.Groups.Item(4).Value))
                                        Else
                                            _WebRequest.AddRange(rangeSpecifier, CLng(deconstructedInTuple.Groups.Item(4).Value))
                                        End If
                                    End If
                                Else
                                    If rangeSpecifier Is Nothing Then
                                        _WebRequest.AddRange(CLng(deconstructedInTuple.Groups.Item(6).Value))
                                    Else
                                        _WebRequest.AddRange(rangeSpecifier, CLng(deconstructedInTuple.Groups.Item(6).Value))
                                    End If
                                End If
                            End If
                        Next
                    End If
                Case "referer"
                    _WebRequest.Referer = value
                Case "transfer-encoding"
                    _WebRequest.SendChunked = True
                    _WebRequest.TransferEncoding = value
                Case "user-agent"
                    _WebRequest.UserAgent = value
                Case Else
                    ' Set replaces any earlier value for the same key rather than appending.
                    _WebRequest.Headers.Set(key, value)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Obtiene o establece el encabezado user-agent del HttpWebRequest.
    ''' </summary>
    Public Property UserAgent As String
        Get
            Return _WebRequest.UserAgent
        End Get
        Set(value As String)
            Me("User-Agent") = value
        End Set
    End Property

    ''' <summary>
    ''' Estable un encabezado Authorization.
    ''' </summary>
    Public Sub SetAuthorization(value As String)
        Me("Authorization") = value
    End Sub

    ''' <summary>
    ''' Establece autentificación básica.
    ''' </summary>
    Public Sub SetBasicAuthorization(firstKey As String, Optional secondKey As String = Nothing)
        ' A missing secondKey concatenates as empty, giving "user:". For "a" and "b" the header is
        ' "Basic YTpi".
        Me("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(firstKey & ":" & secondKey))
    End Sub

    ''' <summary>
    ''' Establece autentificación usando el protocolo de seguridad Negotiate.
    ''' </summary>
    Public Sub SetDigestAuthorization(userName As String, password As String)
        ' This sets Credentials, not a header, so Clone does not copy it and a followed redirect
        ' goes without it.
        _WebRequest.Credentials = New NetworkCredential(userName, password)
    End Sub

    ''' <param name="parameters">Nombre del parámetro, valor del parámetro</param>
    ''' <summary>
    ''' Establece autentificación usando el protocolo OAuth 1.0.
    ''' </summary>
    Public Sub SetOAuth10Authorization(parameters As IEnumerable(Of KeyValuePair(Of String, String)))
        ' Keys and values are URL-encoded and each value is quoted. ("oauth_token","abc") gives
        ' oauth_token="abc".
        Me("Authorization") = "OAuth " & String.Join(", ", parameters.Select(Function(param) WebUtility.UrlEncode(param.Key) & "=""" & WebUtility.UrlEncode(param.Value) & """"))
    End Sub

    ''' <summary>
    ''' Establece autentificación usando el protocolo OAuth 2.0.
    ''' </summary>
    Public Sub SetBearerAuthorization(accessToken As String)
        Me("Authorization") = "Bearer " & accessToken
    End Sub

    ''' <summary>
    ''' Establece el tipo de contenido, la longitud del contenido y el contenido del HttpWebRequest.
    ''' </summary>
    Public Sub SetContent(contentType As String, content As Byte())
        If contentType IsNot Nothing Then
            _WebRequest.ContentType = contentType
        End If
        ' ContentLength always equals the stored array length, and GetResponse writes exactly that
        ' array. A Nothing array throws here.
        _WebRequest.ContentLength = content.Length
        Me.Content = content
    End Sub

    ''' <summary>
    ''' Establece el tipo de contenido, la longitud del contenido y el contenido (codificado con la codificación por defecto UTF-8) del HttpWebRequest.
    ''' </summary>
    Public Sub SetContent(contentType As String, content As String)
        SetContent(contentType, Encoding.UTF8.GetBytes(content))
    End Sub

    ''' <summary>
    ''' Establece el tipo de contenido y su longitud a 0 del HttpWebRequest.
    ''' </summary>
    Public Sub SetContent(contentType As String)
        If contentType IsNot Nothing Then
            _WebRequest.ContentType = contentType
        End If
        ' Any previously stored body is dropped, so GetResponse writes none.
        _WebRequest.ContentLength = 0
        Me.Content = Nothing
    End Sub

    ''' <summary>
    ''' Establece el tipo de contenido, la longitud del contenido y el contenido (codificado JSON) del HttpWebRequest.
    ''' </summary>
    Public Sub SetContentAsJson(content As Object)
        SetContent("application/json", JsonConvert.SerializeObject(content))
    End Sub

    ''' <summary>
    ''' Envía el request y espera a arrojar la respuesta del servidor (la omite)
    ''' </summary>
    Public Sub Send()
        ' The response is disposed at once, so only the status path and any exception matter.
        Using GetResponse()
        End Using
    End Sub

    ''' <summary>
    ''' Envía el request y espera a arrojar un objeto AdvancedHttpWebResponse
    ''' </summary>
    Public Function GetResponse() As AdvancedHttpWebResponse
        ' The body must be written and its stream closed before GetResponse, or the request is
        ' never completed.
        If Me.Content IsNot Nothing Then
            Using writeStream As Stream = _WebRequest.GetRequestStream()
                writeStream.Write(Me.Content, 0, Me.Content.Length)
            End Using
        End If
        Dim __HttpWebResponse = DirectCast(_WebRequest.GetResponse(), HttpWebResponse)
        ' A redirect is followed only with a non-blank Location and budget left. Otherwise the 3xx
        ' itself is returned to the caller.
        If {301, 302, 303, 307, 308}.Contains(__HttpWebResponse.StatusCode) AndAlso Not String.IsNullOrWhiteSpace(__HttpWebResponse.Headers("Location")) AndAlso _AllowedRedirections > 0 Then
            Dim redirect = __HttpWebResponse.Headers("Location")
            Dim __HttpWebRequest As AdvancedHttpWebRequest
            Try
                redirect = New Uri(__HttpWebResponse.ResponseUri, redirect).AbsoluteUri
                ' The body is not copied, while the method and headers (except Host) are.
                __HttpWebRequest = Me.Clone(redirect, False)
            Catch
                __HttpWebResponse.Dispose()
                Throw
            End Try
            If __HttpWebResponse.StatusCode = HttpStatusCode.SeeOther Then
                If Not String.Equals(Me.Method, "HEAD", StringComparison.OrdinalIgnoreCase) Then
                    __HttpWebRequest.Method = "GET"
                End If
                Me.Content = Nothing
            End If
            ' If scheme, host or port differ, credentials and cookies are not forwarded to the
            ' other server.
            If Uri.Compare(__HttpWebRequest._WebRequest.RequestUri, __HttpWebResponse.ResponseUri, UriComponents.SchemeAndServer, UriFormat.SafeUnescaped, StringComparison.OrdinalIgnoreCase) <> 0 Then
                __HttpWebRequest._WebRequest.Headers.Remove("Authorization")
                __HttpWebRequest._WebRequest.Headers.Remove("Cookie")
            End If
            ' From here on, Base returns the redirected request, not the original one.
            _WebRequest = __HttpWebRequest._WebRequest
            ' The 3xx response is released before the next request so its connection is not held
            ' open.
            __HttpWebResponse.Dispose()
            ' The budget is consumed on this instance, so a later GetResponse call has fewer
            ' redirects left.
            _AllowedRedirections -= 1
            ' Recursion depth is bounded by the remaining redirect budget.
            Return GetResponse()
        Else
            Return New AdvancedHttpWebResponse(__HttpWebResponse)
        End If
    End Function

    ''' <summary>
    ''' Envía el request, lo espera y arroja la respuesta (codificada como texto).
    ''' </summary>
    Public Function GetResponseAsText() As String
        Using response As AdvancedHttpWebResponse = GetResponse()
            Return response.GetResponseAsText()
        End Using
    End Function

    ''' <summary>
    ''' Envía el request, lo espera y arroja la respuesta (codificada como un objeto).
    ''' </summary>
    Public Function GetResponseAsObject() As Object
        Using response As AdvancedHttpWebResponse = GetResponse()
            Return response.GetResponseAsObject()
        End Using
    End Function

    ''' <summary>
    ''' Envía el request, lo espera y arroja la respuesta (codificada en T).
    ''' </summary>
    Public Function GetResponseAs(Of T)() As T
        Using response As AdvancedHttpWebResponse = GetResponse()
            Return response.GetResponseAs(Of T)()
        End Using
    End Function

    ''' <summary>
    ''' Obtiene o establece un valor que especifica el número máximo de redirecciones seguidas que realizará el objeto de solicitud al responder a la solicitud.
    ''' </summary>
    Public Property AllowedRedirections As Integer
        Get
            Return _AllowedRedirections
        End Get
        Set(value As Integer)
            ' Negative values become 0, and 0 disables redirect following.
            _AllowedRedirections = Math.Max(value, 0)
        End Set
    End Property

    ''' <summary>
    ''' Clona el HttpWebRequest
    ''' </summary>
    Public Function Clone(Optional newUrl As String = Nothing, Optional copyContent As Boolean = True) As AdvancedHttpWebRequest
        ' The constructor adds the default Accept-Encoding. A copied header then overwrites it.
        ' Timeout and Credentials are not copied.
        Dim __HttpWebRequest As New AdvancedHttpWebRequest(If(newUrl, _WebRequest.RequestUri.ToString()), Me.Method)
        For Each header In _WebRequest.Headers.AllKeys
            Try
                Select Case header.ToLower()
                    Case "host"
                        ' With a new URL, Host is skipped so it follows the new address.
                        If String.IsNullOrWhiteSpace(newUrl) Then  'Si newUrl es null mantengo el host, sino me lo salteo
                            __HttpWebRequest(header) = _WebRequest.Headers(header)
                        End If
                    Case Else
                        ' Headers go through the indexer so restricted ones reach their
                        ' properties. Any header that fails to copy is silently dropped.
                        __HttpWebRequest(header) = _WebRequest.Headers(header)
                End Select
            Catch ex As Exception
            End Try
        Next
        If copyContent AndAlso Me.Content IsNot Nothing Then
            ' A separate array, so the clone and the source never share one body buffer.
            __HttpWebRequest.Content = Me.Content.ToArray()
        End If
        Return __HttpWebRequest
    End Function

End Class

''' <summary>
''' Contenedor de HttpWebResponse que permite un acceso directo a los StreamReader.
''' </summary>
Public Class AdvancedHttpWebResponse
    Implements IDisposable

    Private _HttpWebResponse As HttpWebResponse
    Private _ResponseStream As Stream
    Private _DecompressStream As Stream
    Private _ResponseStreamReader As StreamReader

    ''' <summary>
    ''' HttpWebResponse interno
    ''' </summary>
    Public ReadOnly Property Base As HttpWebResponse
        Get
            Return _HttpWebResponse
        End Get
    End Property

    Public Sub New(ByVal response As HttpWebResponse)
        _HttpWebResponse = response
    End Sub

    ''' <summary>
    ''' Obtiene el número de bytes devueltos por el servidor sin procesar del HttpWebResponse.
    ''' </summary>
    Public ReadOnly Property ContentLength As Long
        Get
            Return _HttpWebResponse.ContentLength
        End Get
    End Property

    ''' <summary>
    ''' Obtiene el status del HttpWebResponse.
    ''' </summary>
    Public ReadOnly Property StatusCode As HttpStatusCode
        Get
            Return _HttpWebResponse.StatusCode
        End Get
    End Property

    ''' <summary>
    ''' Obtiene la descripción de status del HttpWebResponse.
    ''' </summary>
    Public ReadOnly Property StatusDescription As String
        Get
            Return _HttpWebResponse.StatusDescription
        End Get
    End Property

    ''' <summary>
    ''' Obtiene el stream usado en el HttpWebResponse.
    ''' </summary>
    Public Function GetResponseStream() As Stream
        ' Streams are created once and cached. Repeated calls return the same, partly read stream
        ' until DisposeStreams.
        If _ResponseStream Is Nothing Then
            _ResponseStream = _HttpWebResponse.GetResponseStream()
            If _DecompressStream Is Nothing Then
                ' The Content-Encoding match is exact. Any other encoding is returned raw.
                Select Case _HttpWebResponse.ContentEncoding
                    Case "gzip"
                        _DecompressStream = New IO.Compression.GZipStream(_ResponseStream, IO.Compression.CompressionMode.Decompress)
                    Case "deflate"
                        _DecompressStream = New IO.Compression.DeflateStream(_ResponseStream, IO.Compression.CompressionMode.Decompress)
                End Select
            End If
        End If
        Return If(_DecompressStream, _ResponseStream)
    End Function

    ''' <summary>
    ''' Obtiene un StreamReader del HttpWebResponse.
    ''' </summary>
    Public Function GetResponseStreamReader() As StreamReader
        If _ResponseStreamReader Is Nothing Then
            ' StreamReader defaults to UTF-8 with byte order mark detection, and the charset in
            ' Content-Type is not consulted.
            _ResponseStreamReader = New StreamReader(GetResponseStream())
        End If
        Return _ResponseStreamReader
    End Function

    ''' <summary>
    ''' Obtiene un StreamReader del HttpWebResponse y lee al final del Stream.
    ''' </summary>
    Public Function GetResponseAsText(Optional keepOpen As Boolean = False) As String

        ' The limit is 1,000,000,000 bytes, which fits in Integer. An unknown length (-1) passes,
        ' and only the transferred, possibly compressed, size is checked.
        If _HttpWebResponse.ContentLength > 1000 * 1000 * 1000 Then
            Throw New Exception("Response too big!")
        End If

        Dim reader As String
        reader = GetResponseStreamReader().ReadToEnd()
        ' Only the streams are closed. The response stays until Dispose.
        If Not keepOpen Then
            Me.DisposeStreams()
        End If
        Return reader
    End Function

    ''' <summary>
    ''' Obtiene un StreamReader del HttpWebResponse y lee al final del Stream convirtíendolo en objeto.
    ''' </summary>
    Public Function GetResponseAsObject(Optional keepOpen As Boolean = False) As Object
        Dim json As String = Me.GetResponseAsText(keepOpen)
        ' Only content types starting with application/xml are converted, and text/xml is not.
        If _HttpWebResponse.ContentType.StartsWith("application/xml", StringComparison.InvariantCultureIgnoreCase) Then
            Try
                Dim xmlDoc As New Xml.XmlDocument
                xmlDoc.LoadXml(json)
                json = JsonConvert.SerializeXmlNode(xmlDoc)
            Catch ex As Exception
                Dim conversionException As New TalvoLioException("Error converting XML to Json.", ex)
                conversionException.Data.Add("XML", json)
                Throw conversionException
            End Try
        End If
        Return DynamicJsonObject.FromString(json)
    End Function

    ''' <summary>
    ''' Obtiene un StreamReader del HttpWebResponse y lee al final del Stream convirtíendolo en objeto de tipo T.
    ''' </summary>
    Public Function GetResponseAs(Of T)(Optional keepOpen As Boolean = False) As T
        Dim json As String = Me.GetResponseAsText(keepOpen)
        ' The default limit of 2,097,152 characters would reject large responses.
        Dim _JavaScriptSerializer As New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Try
            Return _JavaScriptSerializer.Deserialize(Of T)(json)
        Catch ex As Exception
            Throw New TalvoLioException("Error converting String to .Net object.", ex) From {
                        {"String", json}}
        End Try
    End Function

    Public Function GetResponseJsonToObject(Optional keepOpen As Boolean = False) As Object
        Dim json As String = Me.GetResponseAsText(keepOpen)
        Try
            Return JsonToObject.Deserialize(json)
        Catch ex As Exception
            Throw New TalvoLioException("Error converting String to .Net object.", ex) From {
                        {"String", json}}
        End Try
    End Function

    ''' <summary>
    ''' Cierra el Stream y StreamReader del HttpWebResponse
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeStreams()
        ' Using on Nothing skips disposal, so calling Dispose twice is harmless.
        Using _HttpWebResponse
        End Using
        _HttpWebResponse = Nothing
    End Sub

    ''' <summary>
    ''' Cierra el Stream y StreamReader del HttpWebResponse para que se puedan regenerar.
    ''' </summary>
    Public Sub DisposeStreams()
        ' Wrappers are closed before the stream they wrap: reader first, then decompressor, then
        ' raw stream. Each is set to Nothing so later calls recreate or skip it.
        Using _ResponseStreamReader
        End Using
        _ResponseStreamReader = Nothing
        Using _DecompressStream
        End Using
        _DecompressStream = Nothing
        Using _ResponseStream
        End Using
        _ResponseStream = Nothing
    End Sub

End Class
