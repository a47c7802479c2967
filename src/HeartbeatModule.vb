''' <summary>
''' نبضة التطبيق: تبلغ خادم تسجيل الدخول بالبريد المسجل دخوله وبهذا الجهاز،
''' عند الدخول (تجريبي أو بالبريد) وعند فتح لوحة التحكم ثم كل 5 دقائق.
''' لا ترمي أي خطأ، ولا تُبقي من يستدعيها منتظراً إذا لم يرد الخادم.
''' </summary>
Public Module HeartbeatModule

    ' أقصى انتظار للخادم قبل الرجوع إلى من استدعى النبضة
    Private Const WaitMilliseconds As Integer = 3000

    Public Async Function SendAppHeartbeat(email As String) As Task
        Try
            ' The request runs off the calling thread. After the wait it goes on in the background
            ' and its answer is no longer awaited.
            Dim send As Task = Task.Run(Function() PostHeartbeat(email))
            Await Task.WhenAny(send, Task.Delay(WaitMilliseconds))
        Catch
        End Try
    End Function

    ' الطلب نفسه: نفس خادم تسجيل الدخول ونفس المفتاح والتوقيع ومعرف الجهاز
    Private Async Function PostHeartbeat(email As String) As Task
        Try
            Dim requestData As New Dictionary(Of String, String) From {
                {"email", email},
                {"deviceId", login_email.GetDeviceId() & " - Welbedor pro"}
            }
            Dim jsonFields As String = Text.Json.JsonSerializer.Serialize(requestData)
            ' heartbeat.php sits beside the login address on the same server.
            Dim heartbeatUrl As New Uri(New Uri(login_email.API_URL), "heartbeat.php")

            Using client As New Net.Http.HttpClient()
                client.DefaultRequestHeaders.Add("X-Api-Key", login_email.API_KEY)
                client.DefaultRequestHeaders.Add("X-Api-Signature", login_email.CalculateHmac(jsonFields, login_email.API_KEY))
                Dim content As New Net.Http.StringContent(jsonFields, Text.Encoding.UTF8, "application/json")
                Using response As Net.Http.HttpResponseMessage = Await client.PostAsync(heartbeatUrl, content)
                End Using
            End Using
        Catch
            ' لا يوجد اتصال بالخادم: تُهمل النبضة
        End Try
    End Function

End Module
