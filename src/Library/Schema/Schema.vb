Imports System.IO
Imports System.Xml
Imports System.Collections.Specialized

Namespace Library.Schema

	''' <summary>Abstracted class for representing schemas under QRP. That is,
	''' for things like audio, video, et cetera, which infer more information
	''' about a filename.</summary>
	''' <remarks>Right now this class only supports the more vauge clusters like
	''' audio, video, whatever. Another thing you must remember is that
	''' flexibility of schemas is a waste if a program does not have code to take
	''' advantage of them.</remarks>
	Public MustInherit Class Schema
		Implements ISerializable

		Public Enum SchemaTypes
			All = 0 'This property is only used in a Search Request.
			Application = 1
			Audio = 2
			Book = 3
			Image = 4
			Rom = 5
			Video = 6
			WordProcessing = 7
		End Enum

        Public Event SchemaChanged()
        Public Event SchemaToBeChanged()

        'SchemaType is basically a substitute for the string that represents the XML schema ("audio").
        Private SchemaTypeProp As String
		''' <summary>
		''' This holds the type name, such as Audio. ToXML lowercases it for the element name, and
		''' ParseXML compares the lowercased value against the inner element name.
		''' </summary>
		Public Property SchemaType() As String
			Get
				' Two locks are in use. Me guards the two properties, ToXML and Serialize.
				' NameValues.SyncRoot guards the name/value list.
				SyncLock Me
                    Return SchemaTypeProp
                End SyncLock
			End Get
			Set(ByVal Value As String)
				SyncLock Me
					SchemaTypeProp = Value
				End SyncLock
			End Set
		End Property

		' This property only makes sense for Queries. It tells the host what schema
		' to check the query parameters in the query against.
		Private SchemaNamespaceLocationProp As String
		Public Property SchemaNamespaceLocation() As String
			Get
				SyncLock Me
					Return SchemaNamespaceLocationProp
				End SyncLock
			End Get
			Set(ByVal Value As String)
				SyncLock Me
					SchemaNamespaceLocationProp = Value
				End SyncLock
			End Set
		End Property

        ''' <summary>
        ''' ListDictionary keeps insertion order and throws ArgumentException on a duplicate name.
        ''' So Add, ParseXML and Deserialize each accept a name only once per schema.
        ''' </summary>
        Private NameValues As New ListDictionary

        Public Sub New()
            'Schema will be filled with data when the File object calls Deserialize.
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

        ''' <summary>
        ''' The number of name/value pairs held.
        ''' </summary>
        Public ReadOnly Property Worth() As Integer
            Get
                SyncLock NameValues.SyncRoot
                    Return NameValues.Count
                End SyncLock
            End Get
        End Property

        Public Sub Add(ByVal Name As String, ByVal Value As String)
            SyncLock NameValues.SyncRoot
                ' Both events are raised while the NameValues lock is held, one before the pair is
                ' stored and one after. Handlers run inside the lock.
                RaiseEvent SchemaToBeChanged()
                NameValues.Add(Name, Value)
                RaiseEvent SchemaChanged()
            End SyncLock
        End Sub

        Public Function GetValue(ByVal Name As String) As String
            SyncLock NameValues.SyncRoot
                ' An unknown name returns Nothing.
                Return CType(NameValues.Item(Name), String)
            End SyncLock
        End Function

		Public Sub GetAll(ByRef Names() As String, ByRef Values() As String)
            ' The ordering of Keys and Items is exactly bijective.
            SyncLock NameValues.SyncRoot
                ' With no pairs, Count - 1 is -1, which gives zero-length arrays. Keys and values
                ' are copied under one lock, so Names(i) pairs with Values(i).
                ReDim Names(NameValues.Keys.Count - 1)
                NameValues.Keys.CopyTo(Names, 0)
                ReDim Values(NameValues.Values.Count - 1)
                NameValues.Values.CopyTo(Values, 0)
            End SyncLock
        End Sub

		Public Function ContainsName(ByVal Name As String) As Boolean
			SyncLock NameValues.SyncRoot
                Return NameValues.Contains(Name)
            End SyncLock
        End Function

        Public Overridable Function ToXML() As String
            SyncLock Me
                Dim sw As New StringWriter
                Dim xmlWriter As New XmlTextWriter(sw)
                xmlWriter.Namespaces = False

                ' The output is the second form ParseXML reads: a root named after the lowercased
                ' type plus s, wrapping one element of the type with each pair as an attribute. For
                ' example, Audio with title=x gives <audios><audio title="x" /></audios>. No XML
                ' declaration is written.
                xmlWriter.WriteStartElement(SchemaType.ToLower + "s")
                xmlWriter.WriteStartElement(SchemaType.ToLower)
                Dim nvEnum As IDictionaryEnumerator = NameValues.GetEnumerator
                While nvEnum.MoveNext
                    xmlWriter.WriteAttributeString(CType(nvEnum.Key, String), CType(nvEnum.Value, String))
                End While
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndElement()

                xmlWriter.Flush()
                sw.Flush()

                Return sw.GetStringBuilder.ToString()
            End SyncLock
        End Function

        ''' <summary>
        ''' Two forms are accepted. In the first, a singular root such as audio carries the pairs as
        ''' attributes. In the second, a plural root such as audios wraps a singular element that
        ''' carries them. Names are case-sensitive. Unknown roots and XmlException, which a document
        ''' type definition also raises, give Nothing; other exceptions propagate.
        ''' </summary>
        Public Shared Function ParseXML(ByVal TheXML As String) As Schema
            Dim xmlReader As New XmlTextReader(New StringReader(TheXML))
            xmlReader.Namespaces = False
            xmlReader.DtdProcessing = DtdProcessing.Prohibit
            Dim Attributes As Boolean = False
            Dim TheSchema As Schema = Nothing
            Try
                Do While xmlReader.Read
                    If xmlReader.NodeType = XmlNodeType.Element Then Exit Do
                Loop
                ' These throws are caught by the handler below and turn into a Nothing result.
                If xmlReader.EOF Then
                    Throw New XmlException("No Element found.", Nothing)
                Else
                    Select Case xmlReader.Name
                        Case "application" : TheSchema = New Application : Attributes = True
                        Case "audio" : TheSchema = New Audio : Attributes = True
                        Case "book" : TheSchema = New Book : Attributes = True
                        Case "image" : TheSchema = New Image : Attributes = True
                        Case "rom" : TheSchema = New Rom : Attributes = True
                        Case "video" : TheSchema = New Video : Attributes = True
                        Case "wordprocessing" : TheSchema = New WordProcessing : Attributes = True
                        Case "applications" : TheSchema = New Application
                        Case "audios" : TheSchema = New Audio
                        Case "books" : TheSchema = New Book
                        Case "images" : TheSchema = New Image
                        Case "roms" : TheSchema = New Rom
                        Case "videos" : TheSchema = New Video
                        Case "wordprocessings" : TheSchema = New WordProcessing
                        Case Else
                            DebugService.Write("Schema", "Unknown XML Schema: " + vbNewLine + TheXML, False)
                            Return Nothing
                    End Select

                    If Attributes Then
                        ' This is a Metadata element from Transfers, etc.
                        Dim AttributeNum As Integer
                        For AttributeNum = 0 To xmlReader.AttributeCount - 1
                            xmlReader.MoveToAttribute(AttributeNum)
                            TheSchema.Add(xmlReader.Name, xmlReader.Value)
                        Next
                    Else
                        ' This is the Query element.
                        ' Move to next element
                        Do While xmlReader.Read
                            ' This takes the next element of any kind, not only a direct child of
                            ' the root.
                            If xmlReader.NodeType = XmlNodeType.Element Then Exit Do
                        Loop
                        If xmlReader.EOF Then
                            Throw New XmlException("No Internal Element found.", Nothing)
                        Else
                            ' The inner element must be the singular of the root; for example,
                            ' audios needs audio. Anything else fails the parse.
                            If xmlReader.Name = TheSchema.SchemaType.ToLower Then
                                Dim AttributeNum As Integer
                                For AttributeNum = 0 To xmlReader.AttributeCount - 1
                                    xmlReader.MoveToAttribute(AttributeNum)
                                    TheSchema.Add(xmlReader.Name, xmlReader.Value)
                                Next
                            Else
                                Throw New XmlException("Internal Element does not match schema type", Nothing)
                            End If
                        End If
                    End If
                End If
            Catch ex As XmlException
                DebugService.Write("Schema", "XML Exception: " + ex.ToString + vbNewLine + TheXML, False)
                Return Nothing
            End Try

            Return TheSchema
        End Function

        ''' <summary>
        ''' The stream format is: type string, namespace location string, an Int32 count, then that
        ''' many name/value string pairs. The order must match Serialize. Pairs are added to any
        ''' already held, without clearing.
        ''' </summary>
        Public Sub Deserialize(ByVal FileObjStream As Stream) Implements ISerializable.Deserialize
            ' The reader is not closed, so the stream stays open for the caller to read fields
            ' that follow.
            Dim br As New BinaryReader(FileObjStream)
            ' since version 0.8
            SchemaType = br.ReadString
            ' since version 0.8
            SchemaNamespaceLocation = br.ReadString

            'Read in the atributes.
            ' since version 0.8
            Dim Count As Integer = br.ReadInt32
            Dim i As Integer
            For i = 0 To Count - 1
                NameValues.Add(br.ReadString, br.ReadString())
            Next
            RaiseEvent SchemaChanged()
        End Sub

        Public Sub Serialize(ByVal FileObjStream As Stream) Implements ISerializable.Serialize
            SyncLock Me
                Dim bw As New BinaryWriter(FileObjStream)
                ' BinaryWriter.Write(String) throws on Nothing. SchemaType and
                ' SchemaNamespaceLocation must both be set before serializing.
                bw.Write(SchemaType)
                bw.Write(SchemaNamespaceLocation)
                bw.Write(NameValues.Count)
                Dim nvEnum As IDictionaryEnumerator = NameValues.GetEnumerator
                While nvEnum.MoveNext
                    bw.Write(CType(nvEnum.Key, String))
                    bw.Write(CType(nvEnum.Value, String))
                End While
            End SyncLock
        End Sub

    End Class

    Public Class Rom
        Inherits Schema

        Public Const SchemaType As String = "Rom"

        Public Sub New()
            MyBase.New()
            ' The Const SchemaType hides the inherited property inside this class, so MyBase is
            ' needed to set the property. The other subclasses follow the same pattern.
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = "http://www.shareaza.com/schemas/rom.xsd"
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            ' This constructor calls the base parameterless New, not the one above. The type and
            ' location come only from the stream.
            Deserialize(FileObjStream)
        End Sub

    End Class

    Public Class None
        Inherits Schema

        Public Const SchemaType As String = "None"

        Public Sub New()
            MyBase.New()
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = ""
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

        ' Queries should include the Schema element, but no attributes when
        ' the query is for a file without a schema according to http://gtk-gnutella.sourceforge.net/doc/qrt.html
        Public Overrides Function ToXML() As String
            ' A None schema produces no element at all. ParseXML has no case for none, so it never
            ' builds this type.
            Return ""
        End Function

    End Class

    Public Class Image
        Inherits Schema

        Public Const SchemaType As String = "Image"

        Public Sub New()
            MyBase.New()
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = "http://www.shareaza.com/schemas/image.xsd"
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

    End Class

    Public Class Book
        Inherits Schema

        Public Const SchemaType As String = "Book"

        Public Sub New()
            MyBase.New()
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = "http://www.limewire.com/schemas/book.xsd"
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

    End Class

    Public Class Audio
        Inherits Schema

        Public Const SchemaType As String = "Audio"

        Public Sub New()
            MyBase.New()
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = "http://www.limewire.com/schemas/audio.xsd"
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

    End Class

    Public Class Application
        Inherits Schema

        Public Const SchemaType As String = "Application"

        Public Sub New()
            MyBase.New()
            MyBase.SchemaType = SchemaType
            SchemaNamespaceLocation = "http://www.shareaza.com/schemas/application.xsd"
        End Sub

        Public Sub New(ByVal FileObjStream As Stream)
            Deserialize(FileObjStream)
        End Sub

    End Class

End Namespace
