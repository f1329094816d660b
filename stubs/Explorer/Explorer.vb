' Windows Explorer stand-in for PlusTools: NOT a file manager. Windows Explorer, which the program calls to open a
' file in the program that handles it, is a host program this machine lacks. This stand-in only writes, on its
' standard output, each path it was asked to open and whether that file exists; it opens nothing. The program's
' Process.Start("explorer.exe", ...) reaches it through the launcher script explorer.exe beside it, on PATH.
' Usage: mono Explorer.exe <path> ...
Module Explorer
    Function Main(args() As String) As Integer
        For Each arg In args
            Dim path As String = arg.Replace("\", "/")
            Console.WriteLine("explorer.exe stand-in: asked to open " & arg & If(IO.File.Exists(path) OrElse IO.Directory.Exists(path), " (exists)", " (not found)"))
        Next
        Return 0
    End Function
End Module
