Namespace Data.WebAuth

    Friend NotInheritable Class OAuthBase
        Private Shared ReadOnly _Random As New Random()

        ''' <summary>
        ''' Construct a new OAuthBase instance
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' URL Encoding
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Friend Shared Function UrlEncode(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim result As New System.Text.StringBuilder()

            For Each symbol As Byte In System.Text.Encoding.UTF8.GetBytes(value)
                ' Only unreserved characters pass through. Others become % plus the hex of
                ' each UTF-8 byte: a space gives %20, é gives %C3%A9.
                If "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~".IndexOf(Convert.ToChar(symbol)) = -1 Then
                    result.Append("%" + String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:X2}", symbol))
                Else
                    result.Append(Convert.ToChar(symbol))
                End If
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' URL Decoding
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Friend Shared Function UrlDecode(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim decoded As New System.Text.StringBuilder()
            Dim pending As New List(Of Byte)()
            Dim index = 0
            While index < value.Length
                If value(index) = "%"c AndAlso index < value.Length - 2 Then
                    Dim sPercent = Mid(value, index + 2, 2)
                    pending.Add(Byte.Parse(sPercent, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture))
                    index += 3
                Else
                    If pending.Count > 0 Then
                        decoded.Append(System.Text.Encoding.UTF8.GetString(pending.ToArray()))
                        pending.Clear()
                    End If
                    decoded.Append(value(index))
                    index += 1
                End If
            End While
            decoded.Append(System.Text.Encoding.UTF8.GetString(pending.ToArray()))

            Return decoded.ToString()
        End Function

        ''' <summary>
        ''' Generate the signature
        ''' </summary>
        ''' <param name="url"></param>
        ''' <param name="consumerSecret"></param>
        ''' <param name="httpMethod"></param>
        ''' <param name="parameters"></param>
        ''' <param name="tokenSecret"></param>
        Friend Shared Function GenerateSignature(url As Uri, httpMethod As String, consumerSecret As String, tokenSecret As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String
            ' The ByRef outputs receive the same normalized URL and parameter string that went
            ' into the signature base.
            Dim signatureBase = GenerateSignatureBase(url, httpMethod, parameters, normalizedUrl, normalizedParameters)

            Using hmacsha1 As New System.Security.Cryptography.HMACSHA1()
                ' The key is the encoded consumer secret, then '&', then the encoded token secret.
                ' The '&' stays when there is no token secret, so "abc" alone gives the key
                ' "abc&".
                hmacsha1.Key = System.Text.Encoding.ASCII.GetBytes($"{UrlEncode(consumerSecret)}&{If(String.IsNullOrEmpty(tokenSecret), "", UrlEncode(tokenSecret))}")
                Dim dataBuffer = System.Text.Encoding.ASCII.GetBytes(signatureBase)
                Dim hashBytes = hmacsha1.ComputeHash(dataBuffer)

                Return Convert.ToBase64String(hashBytes)
            End Using
        End Function

        ''' <summary>
        ''' Generate the signature base
        ''' </summary>
        ''' <param name="url"></param>
        ''' <param name="httpMethod"></param>
        ''' <param name="parameters"></param>
        ''' <param name="normalizedUrl"></param>
        ''' <param name="normalizedParameters"></param>
        ''' <returns>
        ''' </returns>
        Private Shared Function GenerateSignatureBase(url As Uri, httpMethod As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String
            Dim signatureBase = New System.Text.StringBuilder()
            ' Url.Query starts with '?', so a bare '?' is skipped. Query pairs are decoded and
            ' encoded again before they are signed.
            If Not String.IsNullOrEmpty(url.Query) AndAlso url.Query.Length > 1 Then
                For Each pair In url.Query.Substring(1).Split("&"c)
                    Dim separator = pair.IndexOf("="c)
                    Dim pairName = If(separator < 0, pair, pair.Substring(0, separator))
                    Dim pairValue = If(separator < 0, String.Empty, pair.Substring(separator + 1))
                    signatureBase.Append("&"c)
                    signatureBase.Append(UrlEncode(UrlDecode(pairName.Replace("+"c, " "c))))
                    signatureBase.Append("="c)
                    signatureBase.Append(UrlEncode(UrlDecode(pairValue.Replace("+"c, " "c))))
                Next
            End If

            For Each item In parameters
                ' Parameters with an empty value are left out of the signature. The exception is
                ' oauth_token, which is kept as "oauth_token=" even when empty.
                If Not String.IsNullOrEmpty(item.Value) OrElse String.Equals(item.Key, "oauth_token", StringComparison.OrdinalIgnoreCase) Then
                    signatureBase.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "&{0}={1}", item.Key, UrlEncode(item.Value))
                End If
            Next

            ' Every piece was appended with a leading '&', so only the first one is dropped here.
            ' At least one query pair or kept parameter is required.
            signatureBase.Remove(0, 1) ' Remove the leading ampersand char

            Dim values = signatureBase.ToString().Split("&"c)
            ' Pairs sort by name, then by value, in byte order ('=' sorts before any character).
            Array.Sort(values, Function(x, y) String.CompareOrdinal(x.Replace("="c, ChrW(0)), y.Replace("="c, ChrW(0))))

            normalizedParameters = String.Join("&", values)
            normalizedUrl = GetNormalizedUrl(url)

            Dim result = New System.Text.StringBuilder()
            result.Append(httpMethod.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
            result.Append("&"c)
            result.Append(UrlEncode(normalizedUrl))
            result.Append("&"c)
            result.Append(UrlEncode(normalizedParameters))

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Normalizes the url to scheme, host, non-default port and path
        ''' </summary>
        ''' <param name="url"></param>
        ''' <returns>
        ''' </returns>
        Private Shared Function GetNormalizedUrl(url As Uri) As String
            Dim normalizedUrl = $"{url.Scheme}://{url.Host}"
            If Not ((url.Scheme = "http" AndAlso url.Port = 80) OrElse (url.Scheme = "https" AndAlso url.Port = 443)) Then
                normalizedUrl += ":" + url.Port.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            normalizedUrl += url.AbsolutePath
            Return normalizedUrl
        End Function

        ''' <summary>
        ''' Generate timestamp by UtcNow
        ''' </summary>
        Friend Shared Function GenerateTimeStamp() As String
            ' Default implementation of UNIX time of the current UTC time
            Dim elapsedTime As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)
            ' Convert.ToInt64 rounds the fractional seconds rather than truncating them.
            Return Convert.ToInt64(elapsedTime.TotalSeconds).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Generate nonce
        ''' </summary>
        Friend Shared Function GenerateNonce() As String
            ' The upper bound is exclusive, so nonces range from 123400 to 9999998.
            Return _Random.Next(123400, 9999999).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
