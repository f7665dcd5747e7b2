' Runs one OAuth token operation (an authorization request, a token fetch, a refresh or a revoke)
' using authorization data built from the command-line parameters. The runtime type of that data
' selects either the OAuth 1 or the OAuth 2 routines. Each routine fills a shared parameter
' dictionary and reports failure through an error string. On success, the produced JSON goes
' either to the token JSON file or to the normal output. On failure, the error text is written and
' the exit code is set to 3.
Option Strict On
Option Explicit On
Imports System.Collections.Generic

Namespace gsqlcmd
Friend NotInheritable Class GetTokens
    Friend Enum TokenOperation
        GetAuthCode
        GetToken
        RefreshToken
        RevokeToken
    End Enum

    ''' <summary>
    ''' Private constructor, so the class serves only as a holder for its shared routine.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Sub ExecTokenOperation(ByVal p As CommandLineParameters, ByVal mode As TokenOperation)
        p.CreateAuthData()
        If p.AuthData Is Nothing Then
        End If

        ' A refresh with no stored refresh token falls back to requesting a new token, so
        ' RefreshToken with an empty p.RefreshToken behaves exactly like GetToken.
        If mode = TokenOperation.RefreshToken AndAlso String.IsNullOrEmpty(p.RefreshToken) Then
            mode = TokenOperation.GetToken
        End If

        Dim ParsedParams As IDictionary(Of String, Object)
        Dim Result As String = Nothing
        Dim ErrorString As String = Nothing
        Dim rv As Boolean = True

        If TypeOf p.AuthData Is Data.WebAuth.AuthDataOAuth1 Then
            ParsedParams = p.AuthData.GetParams(False)

            Select Case mode
                Case (TokenOperation.GetAuthCode)
                    rv = Data.WebAuth.CoreOAuth1.MakeAuthorizationRequest(ParsedParams, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth1.GetAuthJson(ParsedParams)
                    End If

                Case (TokenOperation.GetToken)
                    rv = Data.WebAuth.CoreOAuth1.GetToken(ParsedParams, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth1.GetTokenJson(ParsedParams)
                    End If

                Case (TokenOperation.RefreshToken)
                    rv = Data.WebAuth.CoreOAuth1.RefreshToken(ParsedParams, False, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth1.GetTokenJson(ParsedParams)
                    End If

                ' The OAuth 1 branch has no revoke case, so RevokeToken lands here, reports the
                ' mode name and sets exit code 3.
                Case Else
                    Helpers.CommandLine.WriteAllText(p.Output, String.Format(Globalization.CultureInfo.InvariantCulture, My.Resources.UnknownMode, mode.ToString), p.OutputEncoding)
                    Environment.ExitCode = 3
                    Return

            End Select

        ElseIf TypeOf p.AuthData Is Data.WebAuth.AuthDataOAuth2 Then
            ParsedParams = p.AuthData.GetParams(False)

            Select Case mode
                Case (TokenOperation.GetAuthCode)
                    rv = Data.WebAuth.CoreOAuth2.MakeAuthorizationRequest(ParsedParams, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth2.GetAuthJson(ParsedParams)
                    End If

                Case (TokenOperation.GetToken)
                    rv = Data.WebAuth.CoreOAuth2.GetToken(ParsedParams, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth2.GetTokenJson(ParsedParams)
                    End If

                Case (TokenOperation.RefreshToken)
                    rv = Data.WebAuth.CoreOAuth2.RefreshToken(ParsedParams, False, ErrorString)
                    If rv Then
                        Result = Data.WebAuth.CoreOAuth2.GetTokenJson(ParsedParams)
                    End If

                Case (TokenOperation.RevokeToken)
                    rv = Data.WebAuth.CoreOAuth2.RevokeToken(ParsedParams, ErrorString)
                    ' No result -> no output

            End Select

        Else
            Helpers.CommandLine.WriteAllText(p.Output, My.Resources.UnknownOAuthVersion, p.OutputEncoding)
            Environment.ExitCode = 3
            Return
        End If

        ' A failed call writes ErrorString to the output and sets exit code 3. A success with an
        ' empty Result, as after an OAuth 2 revoke, writes nothing and leaves the exit code
        ' untouched.
        If Not rv Then
            Helpers.CommandLine.WriteAllText(p.Output, ErrorString, p.OutputEncoding)
            Environment.ExitCode = 3
        ElseIf Not String.IsNullOrEmpty(Result) Then
            If Not String.IsNullOrEmpty(p.TokenJson) Then
                ' The token JSON file is always written as UTF-8 without a byte order mark,
                ' whatever output encoding is configured.
                Helpers.CommandLine.WriteAllText(p.TokenJson, Result, New System.Text.UTF8Encoding(False))
            Else
                Helpers.CommandLine.WriteAllText(p.Output, Result, p.OutputEncoding)
            End If
        End If
    End Sub

End Class
End Namespace
