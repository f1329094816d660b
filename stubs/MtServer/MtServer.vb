' MT stand-in for PlusTools: a small test server, NOT a machine-translation engine.
' It answers the program's MT requests (GET with the text in q=, or POST with a JSON "text" value or a plain body)
' on http://127.0.0.1:<port>/ with System.Net.HttpListener. Words are translated one by one from words.txt, a
' tab-separated word list (its first line after the # comments names the two languages); unknown words, markup
' <...>, tag placeholders {...}, entities &...; and paragraph marks (<hr>, <wbr>, {1001}) stay in place. The reply
' is {"<key>":"<text>"}, <key> being the json= query value (default translatedText); sl= equal to the list's second
' language translates backwards. Usage: mono MtServer.exe <port>
Imports System.Net
Imports System.Text

Module MtServer
    Dim forward As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Dim backward As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Dim secondLang As String = ""

    Function Main(args() As String) As Integer
        If args.Length < 1 OrElse Val(args(0)) < 1 Then Console.Error.WriteLine("Usage: mono MtServer.exe <port>") : Return 2
        Dim listFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "words.txt")
        Dim lines() As String = Array.FindAll(IO.File.ReadAllLines(listFile, Encoding.UTF8), Function(l) Not l.StartsWith("#"))
        secondLang = Split(lines(0) & vbTab, vbTab)(1).Trim
        For i As Integer = 1 To lines.Length - 1
            Dim pair() As String = Split(lines(i), vbTab)
            If pair.Length < 2 Then Continue For
            forward(pair(0).Trim) = pair(1).Trim
            backward(pair(1).Trim) = pair(0).Trim
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & CInt(Val(args(0))) & "/")
        listener.Start()
        Console.WriteLine("MT stand-in listening on http://127.0.0.1:" & CInt(Val(args(0))) & "/")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                answer(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        Loop
    End Function

    Sub answer(ctx As HttpListenerContext)
        Dim query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each part As String In Split(Mid(ctx.Request.Url.Query, 2), "&")
            Dim eq As Integer = InStr(part, "=")
            If eq > 1 Then query(WebUtility.UrlDecode(Left(part, eq - 1))) = WebUtility.UrlDecode(Mid(part, eq + 1))
        Next
        Dim text As String = ""
        If Not query.TryGetValue("q", text) Then
            Using reader As New IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                text = jsonText(reader.ReadToEnd())
            End Using
        End If
        Dim key As String = "translatedText"
        If query.ContainsKey("json") Then key = query("json")
        Dim sl As String = ""
        query.TryGetValue("sl", sl)
        Dim reverse As Boolean = sl IsNot Nothing AndAlso secondLang.Length > 0 AndAlso sl.StartsWith(secondLang, StringComparison.OrdinalIgnoreCase)
        Dim reply As String = "{""" & key & """:""" & jsonEscape(translate(text, reverse)) & """}"
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
        Console.WriteLine(ctx.Request.HttpMethod & " " & text.Length & " chars")
    End Sub

    ' The first "text" value of a JSON body (a string or the first string of an array), else the body itself.
    Function jsonText(body As String) As String
        Dim m = RegularExpressions.Regex.Match(body, """text""\s*:\s*\[?\s*""((?:[^""\\]|\\.)*)""", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return body
        Return RegularExpressions.Regex.Unescape(m.Groups(1).Value)
    End Function

    Function translate(text As String, reverse As Boolean) As String
        Dim list = If(reverse, backward, forward)
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        Do While i < text.Length
            Dim c As Char = text(i)
            Dim stopAt As Integer = -1
            If c = "<"c Then stopAt = text.IndexOf(">"c, i)
            If c = "{"c Then stopAt = text.IndexOf("}"c, i)
            If c = "&"c Then stopAt = text.IndexOf(";"c, i) : If stopAt > i + 9 Then stopAt = -1
            If stopAt > i Then
                sb.Append(text, i, stopAt - i + 1) : i = stopAt + 1
            ElseIf Char.IsLetter(c) Then
                Dim j As Integer = i
                Do While j < text.Length AndAlso Char.IsLetter(text(j))
                    j += 1
                Loop
                Dim word As String = text.Substring(i, j - i)
                Dim found As String = Nothing
                If list.TryGetValue(word, found) Then
                    If word.Length > 1 And word = word.ToUpper Then
                        found = found.ToUpper
                    ElseIf Char.IsUpper(word(0)) Then
                        found = Char.ToUpper(found(0)) & found.Substring(1)
                    End If
                    word = found
                End If
                sb.Append(word) : i = j
            Else
                sb.Append(c) : i += 1
            End If
        Loop
        Return sb.ToString()
    End Function

    Function jsonEscape(text As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In text
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If AscW(c) < 32 Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
End Module
