' Video metadata schema: the default constructor sets its type name and namespace location, and
' the stream constructor fills it by deserializing.
Namespace Library.Schema
Public Class Video
    Inherits Schema
    Public Const SchemaType As String = "Video"
    Sub New()
        MyBase.SchemaType = Video.SchemaType
        SchemaNamespaceLocation = "http://www.limewire.com/schemas/video.xsd"
    End Sub
    Sub New(ByVal FileObjStream As IO.Stream)
        Deserialize(FileObjStream)
    End Sub
End Class
End Namespace
