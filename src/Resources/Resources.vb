' The program's images, kept as files in Resources/ and embedded in the assembly.
Namespace My.Resources
    Friend Module Resources
        ''' <summary>
        ''' Reads the embedded image whose manifest name is "PlusTools." plus name plus ".png", e.g.
        ''' "word" gives "PlusTools.word.png", and returns it as a new Bitmap.
        ''' </summary>
        Private Function image(ByVal name As String) As Bitmap
            Using s As System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("PlusTools." & name & ".png")
                Return New Bitmap(s)
            End Using
        End Function
        ''' <summary>
        ''' Each of these properties calls image on every read, so each read builds a separate
        ''' Bitmap rather than returning one shared image.
        ''' </summary>
        Friend ReadOnly Property word As Bitmap
            Get
                Return image("word")
            End Get
        End Property
        Friend ReadOnly Property oasis As Bitmap
            Get
                Return image("oasis")
            End Get
        End Property
        Friend ReadOnly Property WFS As Bitmap
            Get
                Return image("WFS")
            End Get
        End Property
        Friend ReadOnly Property clip As Bitmap
            Get
                Return image("clip")
            End Get
        End Property
        Friend ReadOnly Property wf As Bitmap
            Get
                Return image("wf")
            End Get
        End Property
        ''' <summary>
        ''' The name passed to image must match the embedded file's name exactly, including case.
        ''' </summary>
        Friend ReadOnly Property PlusTools As Bitmap
            Get
                Return image("PlusTools")
            End Get
        End Property
        Friend ReadOnly Property faviconPT As Bitmap
            Get
                Return image("faviconPT")
            End Get
        End Property
    End Module
End Namespace
