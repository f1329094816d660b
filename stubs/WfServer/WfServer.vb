' Stand-in for the remote TM/glossary server (WFS), which cannot be had here. It answers the
' program's HTTP GET requests (postCommandWFR in src/FileEditorTools.RemoteServer.vb) on 127.0.0.1 from two
' WFC tab-text files in a folder, <account>.tm.txt and <account>.glossary.txt; an address whose
' path holds "glossary" (wf://tm:pw@127.0.0.1:PORT/glossary) opens the glossary. Offsets are
' bytes of the UTF-8 text, as in a local UTF-8 file.
' Start: mono WfServer.exe <port> <folder> <account> <password> [sourceLang targetLang]
' Commands: 22 connect, 25 disconnect, 43 alive, 13 counters, 26/77 page, 80/81 find,
' 15 concordance (then &getdata pages), 10/52 add or update, 8 locate, 4/58 reorganize,
' 5 TM lookup, 11/53 delete, 12/56 update (TM/glossary); &getstatus gives the last status.
Imports System.Net
Imports System.Text.RegularExpressions

Module WfServer
    Public account, srcLang, trgLang As String
    Private password As String
    Private tm, glossary As WfcFile
    Private ReadOnly sessions As New HashSet(Of String)
    Private ReadOnly lastStatus As New Dictionary(Of String, String)
    Private ReadOnly pending As New Dictionary(Of String, String)

    Sub Main(args As String())
        If args.Length < 4 Then
            Console.WriteLine("Usage: WfServer.exe <port> <folder> <account> <password> [sourceLang targetLang]")
            Environment.Exit(2)
        End If
        account = args(2) : password = args(3)
        srcLang = If(args.Length > 5, args(4), "en") : trgLang = If(args.Length > 5, args(5), "fr")
        Directory.CreateDirectory(args(1))
        tm = New WfcFile(Path.Combine(args(1), account & ".tm.txt"), False)
        glossary = New WfcFile(Path.Combine(args(1), account & ".glossary.txt"), True)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("WfServer stand-in on http://127.0.0.1:" & args(0) & "/ for account " & account)
        Do
            Dim ctx = listener.GetContext()
            Dim reply As String
            Try
                reply = Answer(ctx.Request)
            Catch ex As Exception
                reply = "000 " & ex.Message
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(reply)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(req As HttpListenerRequest) As String
        Dim q As New Dictionary(Of String, String)
        Dim raw = req.RawUrl, k = raw.IndexOf("?"c)
        If k >= 0 Then
            For Each pair In raw.Substring(k + 1).Split("&"c)
                Dim eq = pair.IndexOf("="c)
                If eq < 0 Then q(pair) = "" Else q(pair.Substring(0, eq)) = WebUtility.UrlDecode(pair.Substring(eq + 1))
            Next
        End If
        Dim who = If(req.Headers("From"), "")
        Dim cmd = CInt(Val(If(q.ContainsKey("cmd"), q("cmd"), "-1")))
        Dim para = If(q.ContainsKey("para"), q("para"), "")
        If cmd = 22 Then Return Connect(who, para)
        If cmd = 25 Then sessions.Remove(who) : Return "[32.25.Disconnected]"
        If Not sessions.Contains(who) Then Return "Not connected"
        If q.ContainsKey("getstatus") Then Return lastStatus(who)
        If q.ContainsKey("getdata") Then Return NextPage(who, CInt(Val(q("getdata"))))
        ' The command picks the file where it names one, else the address path does.
        Dim f = tm
        If " 77 81 52 58 53 56 ".Contains(" " & cmd & " ") Then f = glossary
        If Not " 26 80 10 4 11 12 ".Contains(" " & cmd & " ") AndAlso req.Url.AbsolutePath.ToLower.Contains("glossary") Then f = glossary
        f.Refresh()
        Dim status As String
        Select Case cmd
            Case 43 : Return "1"
            Case 13 : Return f.Counters()
            Case 26, 77 : Return f.Page(para)
            Case 80, 81 : Return f.Find(para)
            Case 8 : Return f.Locate(para)
            Case 5 : Return Lookup(para)
            Case 15
                Dim found = f.Concordance(para)
                pending(who) = String.Join("", found.Select(Function(l) l & vbCrLf))
                status = found.Count & " found"
            Case 10, 52 : status = f.Add(para)
            Case 11, 53 : status = f.Delete(para)
            Case 12, 56 : status = f.Update(para)
            Case 4, 58
                If Not String.Equals(para.Trim("/"c), account, StringComparison.OrdinalIgnoreCase) Then Return "[27." & cmd & ".Account " & para & " does not exist]"
                status = f.Reorganize()
            Case Else : Return "[30." & cmd & ".Unknown command]"
        End Select
        lastStatus(who) = "[32." & cmd & "." & status & "]"
        Return lastStatus(who)
    End Function

    Private Function Connect(who As String, para As String) As String
        Dim k = para.IndexOf(":"c)
        Dim name = If(k < 0, para, para.Substring(0, k)), pw = If(k < 0, "", para.Substring(k + 1))
        If Not String.Equals(name, account, StringComparison.OrdinalIgnoreCase) Then Return "[27.22.Account " & name & " does not exist]"
        If pw <> password Then Return "[26.22.Password not valid]"
        sessions.Add(who)
        lastStatus(who) = "[32.OK]"
        Return "[32.22.Connected to " & account & "]"
    End Function

    ' Concordance results go out in pages of at most size characters, cut after a line end.
    Private Function NextPage(who As String, size As Integer) As String
        Dim rest = If(pending.ContainsKey(who), pending(who), "")
        Dim cut = rest.Length
        If cut > size Then cut = rest.LastIndexOf(vbLf, size) + 1
        If cut < 1 Then cut = rest.IndexOf(vbLf) + 1
        pending(who) = rest.Substring(cut)
        Return rest.Substring(0, cut)
    End Function

    ' Matches of a segment in the TM, best first: a 3-digit score then the TM line, and after
    ' ChrW(16) the glossary terms found in the segment as "source<tab>target".
    Private Function Lookup(segment As String) As String
        tm.Refresh() : glossary.Refresh()
        Dim hits As New List(Of KeyValuePair(Of Integer, String))
        For Each l In tm.Entries()
            Dim score = Similarity(segment, tm.Source(l))
            If score >= 50 Then hits.Add(New KeyValuePair(Of Integer, String)(score, l))
        Next
        Dim reply = String.Join(vbCr, hits.OrderByDescending(Function(h) h.Key).Take(10).Select(Function(h) h.Key.ToString("000") & h.Value))
        If reply = "" Then reply = "000"
        Dim terms = glossary.Entries().Where(Function(l) glossary.Source(l).Trim <> "" AndAlso
            Regex.IsMatch(segment, "(?<!\w)" & Regex.Escape(glossary.Source(l).Trim) & "(?!\w)", RegexOptions.IgnoreCase)).Select(Function(l) glossary.Source(l) & vbTab & glossary.Target(l)).ToList
        If terms.Count > 0 Then reply &= ChrW(16) & String.Join(vbCr, terms)
        Return reply
    End Function

    ' 100 for the same text, else 100 less the share of words to change (word edit distance), at most 99.
    Private Function Similarity(a As String, b As String) As Integer
        If a = b Then Return 100
        Dim x = Tokens(a), y = Tokens(b)
        If x.Length = 0 Or y.Length = 0 Then Return 0
        Dim d(x.Length, y.Length) As Integer
        For i = 0 To x.Length : d(i, 0) = i : Next
        For j = 0 To y.Length : d(0, j) = j : Next
        For i = 1 To x.Length
            For j = 1 To y.Length
                d(i, j) = Math.Min(Math.Min(d(i - 1, j), d(i, j - 1)) + 1, d(i - 1, j - 1) + If(x(i - 1) = y(j - 1), 0, 1))
            Next
        Next
        Return Math.Min(99, CInt(Math.Floor(100 * (1 - d(x.Length, y.Length) / Math.Max(x.Length, y.Length)))))
    End Function

    Private Function Tokens(s As String) As String()
        Return Regex.Matches(s.ToLowerInvariant, "&t[a-z]+;|\w+").Cast(Of Match).Select(Function(m) m.Value).ToArray
    End Function
End Module

' One WFC tab-text file, held as its lines and rewritten after each change (CRLF, UTF-8).
Class WfcFile
    Private ReadOnly filePath As String, isGlossary As Boolean
    Private lines As New List(Of String), starts As New List(Of Long)
    Private total As Long, bom As Boolean, stamp As String

    Sub New(thePath As String, glo As Boolean)
        filePath = thePath : isGlossary = glo
        If Not File.Exists(thePath) Then
            Dim s = If(glo, "!", "%")
            lines.Add(String.Join(vbTab, s & If(glo, "!Solnorix Glossary", Now.ToString("yyyyMMdd~HHmmss")), s & "WfServer", s & "S=0000000000",
                                  s & srcLang, s & "L=0000000000", s & trgLang, s & "M=0000000000") & If(glo, "", vbTab & "Solnorix Classic TM"))
            Save()
        End If
        Refresh()
    End Sub

    ' Reloads the file when it changed on disk since it was last read or written here.
    Sub Refresh()
        If Stamped() = stamp Then Exit Sub
        Dim b = File.ReadAllBytes(filePath)
        bom = b.Length > 2 AndAlso b(0) = &HEF AndAlso b(1) = &HBB AndAlso b(2) = &HBF
        Dim skip = If(bom, 3, 0)
        lines = Encoding.UTF8.GetString(b, skip, b.Length - skip).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf).ToList
        If lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)
        stamp = Stamped()
        Index()
    End Sub

    Private Sub Save()
        Dim body = Encoding.UTF8.GetBytes(String.Join("", lines.Select(Function(l) l & vbCrLf)))
        Using fs As New FileStream(filePath, FileMode.Create)
            If bom Then fs.Write(New Byte() {&HEF, &HBB, &HBF}, 0, 3)
            fs.Write(body, 0, body.Length)
        End Using
        stamp = Stamped()
        Index()
    End Sub

    Private Function Stamped() As String
        Dim fi As New FileInfo(filePath)
        Return fi.LastWriteTimeUtc.Ticks & ":" & fi.Length
    End Function

    Private Sub Index()
        starts.Clear() : total = 0
        For Each l In lines
            starts.Add(total)
            total += Encoding.UTF8.GetByteCount(l) + 2
        Next
    End Sub

    ' A line holds an entry unless it is blank (a deleted entry) or the first line's %/! header.
    Private Function IsEntry(i As Integer) As Boolean
        Return lines(i).Trim.Length > 0 AndAlso Not (i = 0 AndAlso (lines(0).StartsWith("%") OrElse lines(0).StartsWith("!")))
    End Function

    Function Entries() As IEnumerable(Of String)
        Return Enumerable.Range(0, lines.Count).Where(Function(i) IsEntry(i)).Select(Function(i) lines(i))
    End Function

    Private Shared Function Field(line As String, n As Integer) As String
        Dim f = line.Split(ControlChars.Tab)
        Return If(n < f.Length, f(n), "")
    End Function

    Function Source(line As String) As String
        Return Field(line, If(isGlossary, 0, 4))
    End Function

    Function Target(line As String) As String
        Return Field(line, If(isGlossary, 1, 6))
    End Function

    ' Entries that are the same translation: source and target, and the languages in a TM.
    Private Function Key(line As String) As String
        Return If(isGlossary, "", Field(line, 3) & vbTab & Field(line, 5) & vbTab) & Source(line) & vbTab & Target(line)
    End Function

    Private Shared Function Norm(s As String) As String
        Return s.Trim(ControlChars.Cr, ControlChars.Lf).TrimEnd(" "c, ControlChars.Tab)
    End Function

    Private Function IndexOfEntry(entry As String) As Integer
        Dim n = Norm(entry)
        Return Enumerable.Range(0, lines.Count).Where(Function(i) IsEntry(i) AndAlso Norm(lines(i)) = n).DefaultIfEmpty(-1).First
    End Function

    Private Function Lang(n As Integer) As String
        Dim v = ""
        If lines.Count > 0 AndAlso Not IsEntry(0) Then v = Field(lines(0), n).Trim("%"c, "!"c)
        If v = "" AndAlso Not isGlossary Then v = Field(If(Entries().FirstOrDefault, ""), n)
        Return If(v <> "", v, If(n = 3, srcLang, trgLang))
    End Function

    Function Counters() As String
        Return "FileLength=" & total & ";Lines=" & Entries().Count & ";" & If(isGlossary, "loFileFormat", "TMFileFormat") &
            "=UTF-8;SVersion=WfServer stand-in 1.0;Account=" & account & ";File=" & Path.GetFileName(filePath) &
            ";Source lang.=" & Lang(3) & ";Target lang.=" & Lang(5) & ";Modified=" & File.GetLastWriteTime(filePath).ToString("yyyy-MM-dd HH:mm") & ";"
    End Function

    ' "size,offset": whole lines from the first one starting at or after offset, then CR and the
    ' offset where the last line's text ends.
    Function Page(para As String) As String
        Dim p = para.Split(","c)
        Dim size = Val(p(0)), from = If(p.Length > 1, Val(p(1)), 0)
        Dim first = starts.FindIndex(Function(s) s >= from)
        If first < 0 Then Return ""
        Dim last = first
        While last + 1 < lines.Count AndAlso starts(last + 1) - starts(first) < size
            last += 1
        End While
        Return String.Join(vbCrLf, lines.GetRange(first, last - first + 1)) & vbCr & (starts(last) + Encoding.UTF8.GetByteCount(lines(last)))
    End Function

    ' "[-flags;]offset;text": i ignores case, r searches back from the line holding offset,
    ' otherwise forward from the first line starting at offset. Replies the line, CR, its offset.
    Function Find(para As String) As String
        Dim flags = ""
        If para.StartsWith("-") Then flags = para.Substring(0, para.IndexOf(";"c)) : para = para.Substring(flags.Length + 1)
        Dim k = para.IndexOf(";"c)
        Dim from = Val(para.Substring(0, k)), text = para.Substring(k + 1)
        Dim cmp = If(flags.Contains("i"), StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim order = Enumerable.Range(0, lines.Count)
        order = If(flags.Contains("r"), order.Where(Function(i) starts(i) <= from).Reverse, order.Where(Function(i) starts(i) >= from))
        For Each i In order
            If IsEntry(i) AndAlso lines(i).IndexOf(text, cmp) >= 0 Then Return lines(i) & vbCr & starts(i)
        Next
        Return "000 not found"
    End Function

    ' The offset of an entry, found whole or else by its source.
    Function Locate(entry As String) As String
        Dim i = IndexOfEntry(entry)
        If i < 0 Then i = Enumerable.Range(0, lines.Count).Where(Function(j) IsEntry(j) AndAlso Source(lines(j)) = Source(Norm(entry))).DefaultIfEmpty(-1).First
        Return If(i < 0, "000 not found", "Found" & vbCr & starts(i))
    End Function

    ' Lines whose source or target holds every word, a word over 7 characters less its last 3 and
    ' one of 4 to 7 less its last one, ignoring case; or the phrase itself when it starts with a quote.
    Function Concordance(words As String) As List(Of String)
        words = words.Trim
        Dim terms = If(words.StartsWith(""""), {words.Trim(""""c)}, words.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(w) If(w.Length > 7, w.Substring(0, w.Length - 3), If(w.Length > 3, w.Substring(0, w.Length - 1), w))).ToArray)
        If terms.Length = 0 OrElse terms(0) = "" Then Return New List(Of String)
        Return Entries().Where(Function(l) terms.All(Function(t) (Source(l) & vbTab & Target(l)).IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0)).ToList
    End Function

    ' Each line replaces the entry with the same key, or is appended.
    Function Add(para As String) As String
        Dim added = 0, updated = 0
        For Each l In para.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If l.Trim.Length < 4 Then Continue For
            Dim i = Enumerable.Range(0, lines.Count).Where(Function(j) IsEntry(j) AndAlso Key(lines(j)) = Key(l)).DefaultIfEmpty(-1).First
            If i >= 0 Then lines(i) = l : updated += 1 Else lines.Add(l) : added += 1
        Next
        Save()
        Return added & " added, " & updated & " updated"
    End Function

    ' The entry is blanked in place (spaces of its length), so the offsets of the others hold.
    Function Delete(entry As String) As String
        Dim i = IndexOfEntry(entry)
        If i < 0 Then Return "Not found"
        lines(i) = New String(" "c, Encoding.UTF8.GetByteCount(lines(i)))
        Save()
        Return "Deleted"
    End Function

    ' "old CR new": the old entry is replaced in place, or the new one appended when it is gone.
    Function Update(para As String) As String
        para = para.Trim(ControlChars.Cr, ControlChars.Lf)
        Dim k = para.IndexOf(vbCr)
        Dim i = IndexOfEntry(para.Substring(0, k))
        Dim newEntry = para.Substring(k + 1).Trim(ControlChars.Cr, ControlChars.Lf)
        If i < 0 Then lines.Add(newEntry) Else lines(i) = newEntry
        Save()
        Return If(i < 0, "Added", "Updated")
    End Function

    ' Drops blanked lines and repeated spaces, keeps the last of entries with the same key, and
    ' sorts a glossary by source.
    Function Reorganize() As String
        Dim seen As New HashSet(Of String)
        Dim kept = Entries().Select(Function(l) Regex.Replace(l, " {2,}", " ").Trim(" "c)).Reverse.Where(Function(l) seen.Add(Key(l))).Reverse.ToList
        If isGlossary Then kept = kept.OrderBy(Function(l) Source(l).ToLowerInvariant).ToList
        If lines.Count > 0 AndAlso Not IsEntry(0) AndAlso lines(0).Trim <> "" Then kept.Insert(0, lines(0))
        lines = kept
        Save()
        Return "Reorganized, " & seen.Count & " entries"
    End Function
End Class
