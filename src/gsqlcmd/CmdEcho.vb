' Writes progress and error lines for download and command tasks to the console, or, in check-only
' mode, appends status lines to a file. The Friend overloads all funnel into a private
' six-argument Echo, with the EchoError overloads marking the call as an error. That method uses
' the shared Echo flags to pick which of the URL, post data, input file name and output file name
' to show. Each chosen value then goes to the two-argument Echo, which joins it with the status
' and shortens it to EchoWidth, so the flags and width should be set before any echo call.
Imports Galtario.Helpers

Namespace gsqlcmd
''' <summary>
''' Echoes processing information to the Console
''' </summary>
Friend Class CmdEcho
#Region "Properties"
    Friend Shared Property EchoUrl As Boolean
    Friend Shared Property EchoPostData As Boolean
    Friend Shared Property EchoInputFileName As Boolean
    Friend Shared Property EchoOutputFileName As Boolean
    ''' <summary>
    ''' Zero or less turns shortening off; above zero it caps the printed line, counted as name plus
    ''' " - " plus status.
    ''' </summary>
    Friend Shared Property EchoWidth As Integer
#End Region

#Region "Echo Methods"
	''' <summary>
	''' Check-only results are appended to p.FileName whatever the flags say; for real downloads,
	''' 200 and 201 go through the flags while every other code is printed directly.
	''' </summary>
	Friend Shared Sub Echo(p As DownloadParameters)
		Dim name = p.Url.ToString
		If p.CheckOnly Then
			Select Case p.StatusCode
				Case 301, 302, 307 '-- Redirection
					Dim location = p.Location
					If Not String.IsNullOrEmpty(location) AndAlso location.StartsWith("/") Then
						' A relative location is made absolute with the request's authority
						location = New Uri(p.Url.GetLeftPart(UriPartial.Authority) & location).ToString
					End If
					Dim status = String.Format(Globalization.CultureInfo.InvariantCulture,
											   "{0} {1} {2}{3}",
											   p.Url,
											   p.StatusCode,
											   location,
											   Environment.NewLine
											  )
					Galtario.Helpers.CommandLine.AppendAllText(p.FileName, status, p.OutputEncoding)
				Case Else
					Dim status = String.Format(Globalization.CultureInfo.InvariantCulture,
											   "{0} {1}{2}",
											   p.Url,
											   p.StatusCode,
											   Environment.NewLine
											  )
					Galtario.Helpers.CommandLine.AppendAllText(p.FileName, status, p.OutputEncoding)
			End Select
		Else
			Select Case p.StatusCode
				Case 200, 201 'Ok, Created
					Dim status = String.Format(Globalization.CultureInfo.InvariantCulture,
											   "{0} {1}ms",
											   p.StatusCode,
											   p.ResponseTime
											  )
					' The input file name is passed as Nothing, so a download never shows one.
					Echo(name, p.PostData, Nothing, p.OutputFileName, False, status)
				Case Else
					Console.WriteLine("{0} {1} {2}", p.Url, p.StatusCode, p.Message)
			End Select
		End If
	End Sub

	Friend Shared Sub EchoError(t As CmdTask, ex As Exception)
		Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, True, ex.Message)
    End Sub
    Friend Shared Sub EchoError(t As CmdTask, status As String)
        Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, True, status)
    End Sub
    Friend Shared Sub EchoError(url As String, postData As String, inputFileName As String, outputFileName As String, ex As Exception)
        Echo(url, postData, inputFileName, outputFileName, True, ex.Message)
    End Sub
    Friend Shared Sub EchoError(url As String, postData As String, inputFileName As String, outputFileName As String, status As String)
        Echo(url, postData, inputFileName, outputFileName, True, status)
    End Sub
    Friend Shared Sub Echo(t As CmdTask, status As String)
        Echo(t.Url, t.PostData, t.InputFileName, t.OutputFileName, False, status)
    End Sub
    Friend Shared Sub Echo(url As String, postData As String, inputFileName As String, outputFileName As String, status As String)
        Echo(url, postData, inputFileName, outputFileName, False, status)
    End Sub

	''' <summary>
	''' Each selected non-empty value is printed on its own line with the same status, giving up to
	''' four lines per call.
	''' </summary>
	Private Shared Sub Echo(url As String, postData As String, inputFileName As String, outputFileName As String, isError As Boolean, status As String)
		Dim u = If(EchoUrl AndAlso Not String.IsNullOrEmpty(url), url, Nothing)
		Dim i = If(EchoInputFileName AndAlso Not String.IsNullOrEmpty(inputFileName), IO.Path.GetFileName(inputFileName), Nothing)
		Dim o = If(EchoOutputFileName AndAlso Not String.IsNullOrEmpty(outputFileName), IO.Path.GetFileName(outputFileName), Nothing)
		Dim d = If(EchoPostData AndAlso Not String.IsNullOrEmpty(postData), postData, Nothing)

		If Not String.IsNullOrEmpty(u) Then Echo(u, status)
		If Not String.IsNullOrEmpty(d) Then Echo(d, status)
		If Not String.IsNullOrEmpty(i) Then Echo(i, status)
		If Not String.IsNullOrEmpty(o) Then Echo(o, status)
		'If (About errors) AndAlso (No information about what has been started) Then Write out anyway
		If isError AndAlso String.IsNullOrEmpty(u) AndAlso String.IsNullOrEmpty(d) AndAlso String.IsNullOrEmpty(i) AndAlso String.IsNullOrEmpty(o) Then
			' Here all four values are Nothing, so the name is Nothing and the two-argument Echo
			' prints the status alone.
			Echo(If(u, If(i, o)), status)
		End If
    End Sub
    ''' <summary>
    ''' With EchoWidth 20, a 25-character name and status "OK", the total of 30 exceeds 20, so 14
    ''' characters of the name are kept, followed by "... OK", which is exactly 20 characters.
    ''' </summary>
    Private Shared Sub Echo(name As String, status As String)
        Dim s As String = If(String.IsNullOrEmpty(status), String.Empty, " - " & status)
        If String.IsNullOrEmpty(name) Then
            'If no name is given the output of the status message suffices
            name = status
        ElseIf EchoWidth > 0 Then
            ' Only a line longer than EchoWidth is shortened.
            If name.Length + s.Length > EchoWidth Then
                'If we have already exceeded maximum we can't do much here
                If EchoWidth < 4 Then
                    ' The output is "..." whatever the status.
                    name = "..."
                Else
                    If String.IsNullOrEmpty(status) Then
                        name = name.Substring(0, EchoWidth - 3) & "..."
                    Else
                        If EchoWidth > status.Length + 4 Then
                            name = name.Substring(0, EchoWidth - 4 - status.Length) & "... " & status
                        Else
                            ' When the status plus "... " cannot fit, the name is dropped and the
                            ' status is cut to EchoWidth.
                            name = status.Substring(0, Math.Min(EchoWidth, status.Length))
                        End If
                    End If
                End If
            Else
                'Otherwise we append the status message
                name &= s
            End If
        Else
            'No restrictions
            name &= s
        End If
        Console.WriteLine(name)
    End Sub
#End Region
End Class
End Namespace
