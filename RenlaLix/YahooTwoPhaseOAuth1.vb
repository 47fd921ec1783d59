Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Security.Cryptography

''' <summary>
''' This website provides an excellent introduction to the OAuth protocol.
''' http://hueniverse.com/oauth/guide/authentication/ 
''' 
''' The game plan here was to borrow from this guide and live dangerously without
''' the canonizing help of the oauth.net organization. This is because Yahoo 
''' provided a lousy guide. I want to have something that is easy to read, understand 
''' and modify. I'm hoping that using a plug-in tdtoolsex approach will make it easy 
''' to modify in case Yahoo breaks backwards compatibility (again)
''' </summary>
Public NotInheritable Class YahooTwoPhaseOAuth1
    'This shouldn't be constructed; it's all static methods
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Add a two-legged OAuth 1.0 authorization header to the request
    ''' </summary>
    Public Shared Function SetRequestAuth(request As HttpWebRequest, clientID As String, clientSecret As String) As Boolean
        Dim BaseStringUri As String = Nothing
        Dim BaseString As String = Nothing

        If request Is Nothing Then Return False

        Dim BaseStringParameters As New OAuth1Parameters

        Dim rawTokenSecret As String = Nothing
        BaseStringParameters.oauth_consumer_key = clientID
        Dim Token As String = ""
        BaseStringParameters.oauth_token = Token


        Dim Signature As String = OAuthBase.GenerateSignature(request.RequestUri, _
            request.Method, _
            clientSecret, _
            rawTokenSecret, _
            BaseStringParameters.Parameters, _
            BaseStringUri, BaseString)

        Dim realm As String = GetRealm(request.RequestUri)
        ' Add the OAuth metadata to the Authorization header
        ' (Inspired by Twitterizer strong typing style)
        Dim AuthHeader As StringBuilder = New StringBuilder()
        AuthHeader.AppendFormat("OAuth realm=""{0}""", realm)
        AuthHeader.AppendFormat(",oauth_consumer_key=""{0}""", clientID)
        AuthHeader.AppendFormat(",oauth_token=""{0}""", OAuthBase.UrlEncode(Token))
        AuthHeader.AppendFormat(",oauth_signature_method=""{0}""", "HMAC-SHA1")
        AuthHeader.AppendFormat(",oauth_signature=""{0}""", Uri.EscapeDataString(Signature))
        AuthHeader.AppendFormat(",oauth_timestamp=""{0}""", BaseStringParameters.oauth_timestamp)
        AuthHeader.AppendFormat(",oauth_nonce=""{0}""", BaseStringParameters.oauth_nonce)
        AuthHeader.AppendFormat(",oauth_version=""{0}""", "1.0")

        request.Headers.Add("Authorization", AuthHeader.ToString)

        Return True

    End Function


    'I am using internal variables that implement all of the request + response
    'values. This is while still hopefully maintainable has all of the values
    'in proxy variables so I don't have a danger of an inconsistency between the
    'data and the headers
    Private Shared Function GetAuthContent(url As String,
                                    clientID As String, clientSecret As String,
                                    requestToken As String, requestTokenSecret As String,
                                    ByVal verifier As String, ByVal redirectUrl As String, ByVal oauthSessionHandle As String) As String

        Dim BaseStringUri As String = Nothing
        Dim BaseString As String = Nothing

        Dim BaseStringParameters As New OAuth1Parameters

        BaseStringParameters.oauth_consumer_key = clientID
        BaseStringParameters.oauth_token = requestToken
        BaseStringParameters.oauth_callback = redirectUrl
        BaseStringParameters.oauth_verifier = verifier
        BaseStringParameters.oauth_session_handle = oauthSessionHandle

        Dim Response As String

        Dim Signature As String = OAuthBase.GenerateSignature(New Uri(url), _
            "POST", _
            clientSecret, _
            requestTokenSecret, _
            BaseStringParameters.Parameters, _
            BaseStringUri, BaseString)

        Response = BaseString & "&oauth_signature=" & Uri.EscapeDataString(Signature)

        'Post the OAuth protocol elements in the request body
        Return GetResponse(BaseStringUri, Response)

    End Function

    Private Shared Function GetRealm(uri As Uri) As String
        ' From The OAuth 1.0 spec - http://oauth.net/documentation/spec/
        ' The realm parameter MUST follow the optional step in the authorization header format (section 4.1). 
        ' It indicates a protection space in accordance with RFC2617. 
        ' Realm strings MUST be globally unique and SHOULD resolve to a human readable document or user interface that can be used for the authorization decision.
        ' The default OAuth 1.0 realm: scheme://host:port/
        ' The query string, the load-balancer cookie and the fragment identifier are not considered in the protection space.
        Dim realm As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)

        ' Check if the port number is the default port
        If ((uri.Scheme = "http") And (uri.Port = CInt(80))) Or ((uri.Scheme = "https") And (uri.Port = CInt(443))) Then
        Else
            ' don't append default port numbers, surely the default is... the default
            realm &= ":" & uri.Port.ToString("G", Globalization.CultureInfo.InvariantCulture)
        End If
        Return realm
    End Function


    Private Shared Function ParseTerm(data As String, ByRef term As String) As String
        Dim dataFromTerm As String = data

        Dim startIndex As Int32 = dataFromTerm.IndexOf(term, StringComparison.OrdinalIgnoreCase)

        If startIndex >= 0 Then
            dataFromTerm = dataFromTerm.Substring(startIndex + term.Length)
            If dataFromTerm.IndexOf("&"c) > 0 Then
                dataFromTerm = dataFromTerm.Substring(0, dataFromTerm.IndexOf("&"c))
            End If
            Return dataFromTerm
        End If

        dataFromTerm = Nothing
        Return Nothing

    End Function

    Private Shared Function GetResponse(url As String, queryString As String) As String
        Dim webRequest As HttpWebRequest = Nothing

        webRequest = CType(System.Net.WebRequest.Create(url), HttpWebRequest)
        webRequest.Method = "POST"
        webRequest.ContentType = "application/x-www-form-urlencoded"

        Dim postData As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(DirectCast(queryString, String))
        webRequest.ContentLength = postData.Length

        Dim webResponse As HttpWebResponse

        Using requestStream As Stream = webRequest.GetRequestStream()
            requestStream.Write(postData, 0, postData.Length)
        End Using

        Try
            webResponse = CType(webRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException

            If ex.Status = WebExceptionStatus.ProtocolError Then
                webResponse = CType(ex.Response, HttpWebResponse)
            Else
                Throw
            End If
        End Try

        Dim responseString As String
        Using responseReader As New StreamReader(webResponse.GetResponseStream())
            responseString = responseReader.ReadToEnd()
        End Using

        Return responseString
    End Function

End Class

Friend Class OAuth1Parameters

    'Initial parameters to be signed
    Public Property oauth_consumer_key As String
    Public Property oauth_token As String
    Public Property oauth_verifier As String
    Public Property oauth_callback As String
    Public Property oauth_session_handle As String

    'there are commands that can specify these and override the default for 2 phase oauth
    Public Property oauth_timestamp As String
    Public Property oauth_nonce As String
    Public Property oauth_signature_method As String
    Public Property oauth_version As String

    Public Sub New()
        oauth_version = "1.0"
        oauth_signature_method = "HMAC-SHA1"
        oauth_nonce = OAuthBase.GenerateNonce
        oauth_timestamp = OAuthBase.GenerateTimeStamp
    End Sub

    Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            ' Create a key value pair for the minimum set of OAuth Parameters
            Dim parameterList As New List(Of KeyValuePair(Of String, String))
            If Not String.IsNullOrEmpty(oauth_consumer_key) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", oauth_consumer_key))
            End If

            If oauth_token IsNot Nothing Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_token", oauth_token))
            End If

            If Not String.IsNullOrEmpty(oauth_verifier) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_verifier", oauth_verifier))
            End If

            If Not String.IsNullOrEmpty(oauth_callback) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_callback", oauth_callback))
            End If

            If Not String.IsNullOrEmpty(oauth_session_handle) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_session_handle", oauth_session_handle))
            End If

            ' Private Common OAuth Parameters
            If Not String.IsNullOrEmpty(oauth_timestamp) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_timestamp", oauth_timestamp))
            End If

            If Not String.IsNullOrEmpty(oauth_nonce) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_nonce", oauth_nonce))
            End If

            If Not String.IsNullOrEmpty(oauth_signature_method) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_signature_method", oauth_signature_method))
            End If

            If Not String.IsNullOrEmpty(oauth_version) Then
                parameterList.Add(New KeyValuePair(Of String, String)("oauth_version", oauth_version))
            End If

            Return parameterList
        End Get
    End Property

End Class


Friend NotInheritable Class OAuthBase

    Private Shared _Random As RandomNumberGenerator = RandomNumberGenerator.Create()

    ''' <summary>
    ''' Private constructor, static method access only.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' Percent-encode the value as required by the protocol
    ''' </summary>
    ''' <param name="value"></param>
    Friend Shared Function UrlEncode(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        Dim result As StringBuilder = New StringBuilder()

        For Each symbol As Char In value
            If unreservedChars.IndexOf(symbol) <> -1 Then
                result.Append(symbol)
            Else
                result.Append("%" & String.Format(Globalization.CultureInfo.InvariantCulture, "{0:X2}", Convert.ToInt32(symbol)))
            End If
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' This class needs to decode the url values since they are not fully url encoded
    ''' </summary>
    ''' <param name="value"></param>
    Friend Shared Function UrlDecode(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        Dim indexOfValue As Integer = value.IndexOf("%"c)

        While indexOfValue >= 0 AndAlso indexOfValue < (value.Length - 2)
            Dim escape As String = value.Substring(indexOfValue, 3)
            Dim character As String = Chr(Int32.Parse(escape.Substring(1), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture))
            value = value.Replace(escape, character)
            indexOfValue = value.IndexOf("%"c)
        End While
        Return value
    End Function

    ''' <summary>
    ''' Generate the signature value based on the given signature base and hash algorithm
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="httpMethod"></param>
    ''' <param name="consumerSecret"></param>
    ''' <param name="oauth_token_secret"></param>
    ''' <param name="parameters"></param>
    ''' <returns>A base64 string of hash value</returns>
    Friend Shared Function GenerateSignature(url As Uri, httpMethod As String, consumerSecret As String, oauth_token_secret As String,
                                               parameters As IEnumerable(Of KeyValuePair(Of String, String)),
                                               ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String
        Dim signatureBase As String = GenerateSignatureBase(url, httpMethod, parameters, normalizedUrl, normalizedParameters)

        Dim hash As KeyedHashAlgorithm
        hash = New HMACSHA1

        Using hash
            Dim keyString As Byte()
            hash.Key = System.Text.Encoding.ASCII.GetBytes(
                    String.Format(Globalization.CultureInfo.InvariantCulture, "{0}&{1}",
                        UrlEncode(consumerSecret),
                        If(String.IsNullOrEmpty(oauth_token_secret), "", UrlEncode(oauth_token_secret))
                    ))


            Dim dataBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(signatureBase)
            Dim hashBytes As Byte() = hash.ComputeHash(dataBuffer)
            keyString = hashBytes

            Return Convert.ToBase64String(keyString)
        End Using
    End Function

    ''' <summary>
    ''' Generate the signature base that is used to produce the signature
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="httpMethod"></param>
    ''' <returns>The signature base</returns>
    Private Shared Function GenerateSignatureBase(url As Uri, httpMethod As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String

        Dim signatureBase As StringBuilder = New StringBuilder()
        If (Not String.IsNullOrEmpty(url.Query)) AndAlso (url.Query.Length > 1) Then
            signatureBase.Append("&")
            signatureBase.Append(url.Query.Substring(1))
        End If

        For Each keyValuePair As KeyValuePair(Of String, String) In parameters
            If Not String.IsNullOrEmpty(keyValuePair.Value) OrElse String.Equals(keyValuePair.Key, "oauth_token", StringComparison.OrdinalIgnoreCase) Then
                signatureBase.AppendFormat("&{0}={1}", keyValuePair.Key, UrlEncode(keyValuePair.Value))
            End If
        Next
        signatureBase.Remove(0, 1)

        Dim encodedParams As String() = signatureBase.ToString().Split(New Char() {"&"c})

        ' The protocol sorts by name, then by value, in byte order.
        Array.Sort(encodedParams, Function(x As String, y As String)
                                      Dim byName As Integer = String.CompareOrdinal(x.Split("="c)(0), y.Split("="c)(0))
                                      Return If(byName <> 0, byName, String.CompareOrdinal(x, y))
                                  End Function)

        normalizedParameters = String.Join("&", encodedParams)

        normalizedUrl = GetNormalizedUrl(url)
        Dim result As StringBuilder = New StringBuilder()
        result.AppendFormat("{0}&", httpMethod.ToUpper(CultureInfo.InvariantCulture))
        result.AppendFormat("{0}&", UrlEncode(normalizedUrl))
        result.AppendFormat("{0}", UrlEncode(normalizedParameters))

        Return result.ToString()

    End Function

    ''' <summary>
    ''' Build the normalized URL used in the signature base
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns>normalized URL</returns>
    Private Shared Function GetNormalizedUrl(url As Uri) As String
        ' Make sure the uri is in canonical form. 
        ' uri.AbsoluteUri has a different verbatim meaning than uri.ToString(), 
        ' and doesn't properly escape international names.
        Dim realm As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}://{1}", url.Scheme, url.Host)

        ' Check if the port number is the default port
        ' http://oauth.net/core/1.0a/#anchor3
        ' This is your last chance to do some dirty tricks to get the string right.
        ' http://oauth.net/core/1.0a/#rfc.section.9.1.1.
        If (url.Scheme = "http") AndAlso (url.Port = CInt(80)) Then
        ElseIf (url.Scheme = "https") AndAlso (url.Port = CInt(443)) Then
        Else
            ' don't append default port numbers, surely the default is... the default
            realm &= ":" & url.Port.ToString("G", Globalization.CultureInfo.InvariantCulture)
        End If

        realm &= url.AbsolutePath
        Return realm

    End Function

    ''' <summary>
    ''' Generate a timestamp for using in signature generator
    ''' </summary>
    ''' <returns>A string represents a timestamp</returns>
    Friend Shared Function GenerateTimeStamp() As String
        ' Default implementation of UNIX time of the current UTC time
        Return Convert.ToInt64(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Generate a random string for using in signature generator
    ''' </summary>
    ''' <returns>A random string</returns>
    Friend Shared Function GenerateNonce() As String
        ' Just a simple implementation of a random number between 123400 and 9999999
        Dim randomBytes(3) As Byte
        _Random.GetBytes(randomBytes)
        Return (123400 + CInt(BitConverter.ToUInt32(randomBytes, 0) Mod 9876599UI)).ToString(CultureInfo.InvariantCulture)
    End Function

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' List of characters which will not be encoded when performing URL encoding.
    ''' For more information, see:
    ''' RFC 3986, sec. 2.3. Unreserved Characters (January 2005)
    ''' </summary>
    Private Const unreservedChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~"

#End Region
End Class
