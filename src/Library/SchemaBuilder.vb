' Picks a schema object for a file from its extension alone and stores it on the file, so later
' code can read the matching set of fields.
Imports System.IO
Imports DalbeBex.Library

Namespace Library

    ''' <summary>
    ''' Holds no state, so one instance can serve any number of files.
    ''' </summary>
    Public Class SchemaBuilder

#Region "Functions to Build Schema From Headers"

        ''' <summary>
        ''' Overwrites whatever schema the file already had. The branches are tested top to bottom
        ''' and the first list holding the extension wins. Anything unlisted falls to Schema.None,
        ''' so Schema is set after every call that returns.
        ''' </summary>
        Public Sub BuildSchema(ByVal TheFile As File)

            ' The file extension to lower case
            Dim FileN As New FileInfo(TheFile.FullPath)
            ' LCase makes the match case-insensitive: "Track.MP3" gives ".MP3", then ".mp3", which
            ' selects Schema.Audio; a name with no extension matches no list and ends in
            ' Schema.None.
            Dim FileType As String = LCase(FileN.Extension)

            ' Get the type
            If FileType = ".mp3" OrElse FileType = ".wma" OrElse FileType = ".wav" _
                OrElse FileType = ".ra" OrElse FileType = ".mid" OrElse FileType = ".mp2" OrElse _
                FileType = ".aac" OrElse FileType = ".cda" OrElse FileType = ".ogg" OrElse _
                FileType = ".pcm" Then

                ' Audio File
                TheFile.Schema = New Schema.Audio

            ElseIf FileType = ".avi" OrElse FileType = ".mpg" OrElse FileType = ".mpeg" OrElse _
                FileType = ".mov" OrElse FileType = ".asf" OrElse FileType = ".wmv" Then

                ' Video File
                TheFile.Schema = New Schema.Video

            ElseIf FileType = ".exe" OrElse FileType = ".com" OrElse FileType = ".bat" Then

                ' Application
                TheFile.Schema = New Schema.Application

            ElseIf FileType = ".jpg" OrElse FileType = ".jpeg" OrElse FileType = ".gif" OrElse _
                FileType = ".bmp" OrElse FileType = ".png" OrElse FileType = ".tif" OrElse _
                FileType = ".tiff" OrElse FileType = ".pcx" OrElse FileType = ".png" OrElse _
                FileType = ".tga" OrElse FileType = ".psd" OrElse FileType = ".psp" OrElse _
                FileType = ".ico" OrElse FileType = ".cur" OrElse FileType = ".xbm" Then

                ' Image
                TheFile.Schema = New Schema.Image

            ElseIf FileType = ".lit" Then

                ' Book (*.lit only)
                TheFile.Schema = New Schema.Book

            ElseIf (FileType = ".txt") OrElse (FileType = ".doc") OrElse _
                (FileType = ".rtf") OrElse (FileType = ".pdf") Then

                ' Text File or Document
                TheFile.Schema = New Schema.WordProcessing

            Else

                ' We dunnae know what it is, captain.
                TheFile.Schema = New Schema.None

            End If

        End Sub
#End Region

    End Class

End Namespace
