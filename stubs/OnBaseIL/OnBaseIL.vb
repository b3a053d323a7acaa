' Stand-in for the OnBase integration layer (IL), a server that can't be had here: a small HTTP server on a
' loopback address. It takes the posted JSON record, keeps the decoded document and the record in a folder,
' and answers with what it stored. A body that is not a JSON record or has no document content gets 400.
' Start: mono OnBaseIL.exe [prefix] [folder]   (defaults: http://127.0.0.1:8085/il/ and onbase)
Module OnBaseIL
    Sub Main(args() As String)
        Dim prefix = If(args.Length > 0, args(0), "http://127.0.0.1:8085/il/")
        Dim folder = If(args.Length > 1, args(1), "onbase")
        IO.Directory.CreateDirectory(folder)
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("OnBase IL stand-in listening on " & prefix)
        While True
            Dim context = listener.GetContext()
            Dim answer As String
            Try
                Using reader As New IO.StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                    answer = Store(reader.ReadToEnd(), folder)
                End Using
            Catch ex As Exception
                context.Response.StatusCode = 400
                answer = ex.Message
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ' Keeps the record and its decoded document under a number computed from the record, and answers with both.
    Function Store(body As String, folder As String) As String
        Dim record = Newtonsoft.Json.Linq.JObject.Parse(body)
        Dim content = CStr(record("dokumentDatei"))
        If String.IsNullOrEmpty(content) Then Throw New ArgumentException("The record has no document content (dokumentDatei).")
        Dim document = Convert.FromBase64String(content)
        Dim number As String
        Using sha = Security.Cryptography.SHA256.Create()
            number = BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(body)), 0, 8).Replace("-", "")
        End Using
        Dim documentFile = number & "." & LCase(CStr(record("dateiTyp")))
        IO.File.WriteAllBytes(IO.Path.Combine(folder, documentFile), document)
        IO.File.WriteAllText(IO.Path.Combine(folder, number & ".json"), body)
        Return New Newtonsoft.Json.Linq.JObject From {{"dokumentNummer", number}, {"datei", documentFile}, {"bytes", document.Length}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Module
