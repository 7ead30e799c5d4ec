' Sends one form-encoded POST to FrmMain.AppHost plus "/reader", with the token from FrmMain and
' an instruction that decides which extra fields follow. For "add_attendance" the fields come from
' the emploees entry whose em_rfid equals key, plus the serialized live_workers list, and
' "live_working" sends only that list. The reply body is returned, and WebRequestOk is set so
' callers can check the outcome afterwards.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Text

Module WebService

    Public Function GetConnection(INSTRUCTION As String, Optional key As String = "0000000000") As Object
        Dim response As HttpWebResponse 'Gives the response from site
        Dim reader As StreamReader      'Gives the response from site in stream form
        Dim html_feed As String         'Will have to parse this to extract important section of html content
        Dim postData As New StringBuilder
        postData.Append("user=terminal_user&")
        postData.Append("token=" & FrmMain.TokenTextBox.Text & "&")
        postData.Append("instruction=" & INSTRUCTION & "&")
        Dim message() As Byte
        If INSTRUCTION = "ACTIVATE" Then
            postData.Append("test1=test1&")
            postData.Append("test3=test2&")
        ElseIf INSTRUCTION = "add_attendance" Then
            ' The key must match an em_rfid already in emploees, since the found record's fields
            ' are read straight away.
            Dim EM_now As emploee = emploees.Find(Function(x) x.em_rfid = key)
            Dim time_span As TimeSpan = EM_now.out_time.Subtract(EM_now.in_time)
            postData.Append("em_code=" & EM_now.em_code & "&")
            postData.Append("in_time=" & Format(EM_now.in_time, "HH:mm:ss ") & "&")
            postData.Append("out_time=" & Format(EM_now.out_time, "HH:mm:ss ") & "&")
            postData.Append("place=" & "office" & "&")
            ' Only the Hours and Minutes parts of the span are sent, so an in_time of 08:15 and an
            ' out_time of 17:45 give "09 h 30 m".
            postData.Append("working_hour=" & String.Format("{0:00} h {1:00} m", time_span.Hours, time_span.Minutes) & "&")
            postData.Append("atten_date=" & Format(Now, "yyyy-MM-dd") & "&")
            postData.Append("live_work_json=" & JsonConvert.SerializeObject(live_workers) & "&")
            postData.Append("emp_count=" & live_workers.Count)
        ElseIf INSTRUCTION = "live_working" Then
            postData.Append("live_work_json=" & JsonConvert.SerializeObject(live_workers) & "&")
            postData.Append("emp_count=" & live_workers.Count)
        End If
        ' GetBytes writes no byte-order mark, so message.Length used for ContentLength is exactly
        ' the encoded form body.
        message = New UTF8Encoding(True, True).GetBytes(postData.ToString)
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request = DirectCast(WebRequest.Create(FrmMain.AppHost.Text & "/reader"), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = message.Length
            request.CookieContainer = CookieContainer
            Dim requestStream As Stream = request.GetRequestStream
            requestStream.Write(message, 0, message.Length)
            requestStream.Close()

            'Get the respose from the web page'

            response = DirectCast(request.GetResponse(), HttpWebResponse)
            reader = New StreamReader(response.GetResponseStream())
            html_feed = reader.ReadToEnd() 'Data received
            response.Close() ' frees the connection for the next request
            ' Only this exact reply text counts as failure; any other body, an empty one included,
            ' sets WebRequestOk to True.
            If html_feed = "Incorrect Credentials" Then
                WebRequestOk = False
            Else
                WebRequestOk = True
            End If
            Return html_feed
        Catch y As Exception
            ' On any failure the error is shown in the status bar with the time, and its message
            ' is returned in place of a body, so callers must check WebRequestOk rather than the
            ' return value.
            FrmMain.ToolStripStatusLabel2.Text = Format(Now, "HH:mm:ss ") & y.Message
            WebRequestOk = False
            Return y.Message
        End Try
    End Function

End Module
