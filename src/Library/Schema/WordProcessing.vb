' Word-processing metadata schema: the parameterless constructor sets its type name and namespace
' location, while the stream constructor deserializes an existing document.
Namespace Library.Schema
    Public Class WordProcessing
        Inherits Schema
        Public Const SchemaType As String = "WordProcessing"
        Sub New()
            MyBase.SchemaType = WordProcessing.SchemaType
            SchemaNamespaceLocation = "http://www.shareaza.com/schemas/wordProcessing.xsd"
        End Sub
        Sub New(ByVal FileObjStream As IO.Stream)
            Deserialize(FileObjStream)
        End Sub
    End Class
End Namespace
