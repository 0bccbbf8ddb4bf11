' Represents one library entry backed by a file on disk. It holds the entry's folder and name,
' size, date, SHA1 and TTR hashes with the URNbp value built from them, metadata schema, alternate
' sources and, for incomplete files, the valid parts. Setters take the per-instance SyncWrite lock
' and then SyncRead, while getters take only SyncRead. Several setters also update the database
' index held by the library service, so the index follows the new name, hashes or schema. After
' New, Initialize or the public Deserialize must supply a folder and open the stream; Move,
' MoveUnique and Delete then act on the disk file, and Dispose removes the index entries.
' Serialize and the private Deserialize share one binary layout, field for field.
Imports DalbeBex.Library.Schema
Imports System.IO
Imports DalbeBex.Util.Timing

Namespace Library

Public Class File
    Implements ISerializable
    Implements IDisposable
    Implements IComparable

    ''' <summary>
    ''' Raised by Dispose while SyncWrite is held, before the stream is disposed and the index
    ''' entries are removed.
    ''' </summary>
    Public Event ObjectDisposed(ByVal TheFile As File)
    ''' <summary>
    ''' Raised by the SHA1, TTR and BP setters after each change, carrying the new value, which is
    ''' Nothing when a hash is cleared.
    ''' </summary>
    Public Event URNAdded(ByVal TheNewURN As URN, ByVal TheFile As File)

    ''' <summary>
    ''' Read through Type, whose setter keeps ValidParts in step with changes to and from
    ''' Incomplete.
    ''' </summary>
    Private MyType As FileTypeEnum

    Private MyFolder As Folder
    Private MyFileName As String

    ''' <summary>
    ''' While non-null, MySHA1 and MyTTR are each registered in the database through AddURNs; their
    ''' setters remove the old value before adding the new one.
    ''' </summary>
    Private MySHA1 As URN
    Private MyTTR As URN
    ''' <summary>
    ''' Rebuilt from MySHA1 and MyTTR whenever both are set.
    ''' </summary>
    Private MyBP As URNbp

    Private MySize As Long
    Private MyFileDate As Date

    Private MyDownloadID As Integer
    Private MyWWWURI As Uri

    ''' <summary>
    ''' Opened by Initialize or the public Deserialize only when the file already exists on disk, or
    ''' by CreateFile; Move requires it to be set.
    ''' </summary>
    Public BaseFileStream As BaseFileStream

    Private MySchema As Schema.Schema
    Private MyAltSources As AltSources

    Private MyIsTrusted As Boolean

    ''' <summary>
    ''' Shared by every File and taken first in Move, so moves run one at a time and never hold two
    ''' folder locks in opposite orders.
    ''' </summary>
    Private Shared ReadOnly MoveLock As New Object

    Private MyTigerTree As Hash.Tiger.Tree

    ''' <summary>
    ''' Filename is the only key, so CompareTo has a single case.
    ''' </summary>
    Private MySortBy As SortByEnum
    Public Enum SortByEnum
        Filename
    End Enum

    ''' <summary>
    ''' Set to a new ValidParts when Type becomes Incomplete and cleared when it becomes Complete
    ''' with both hashes present; serialization reads and writes it only for Incomplete files.
    ''' </summary>
    Public ValidParts As ValidParts

    ''' <summary>
    ''' Set by Dispose; Move checks it under SyncWrite and throws ObjectDisposedException.
    ''' </summary>
    Public IsDisposed As Boolean

    ''' <summary>
    ''' Per-instance lock objects; New builds them by concatenation, so each File locks its own
    ''' string instances rather than a shared literal.
    ''' </summary>
    Public SyncRead As String
    Public SyncWrite As String

    Public Sub Initialize(ByVal TheFolder As Folder, ByVal TheFileName As String, ByVal TheSize As Long, ByVal TheFileDate As Date)
        ' Folder is assigned before FileName so that FullPath, used at the end, has both parts.
        Folder = TheFolder
        FileName = TheFileName
        Size = TheSize
        FileDate = TheFileDate
        IsTrusted = True

        ' Builds the schema from the file through the library's schema builder, unlike the
        ' overload below, which parses XML it is given.
        _Module.LibraryService.MySchemaBuilder.BuildSchema(Me)

        ' The False flag is used because the file already exists; CreateFile passes True.
        If System.IO.File.Exists(FullPath) Then BaseFileStream = New BaseFileStream(FullPath, False)
    End Sub

    Public Sub Initialize(ByVal TheFolder As Folder, ByVal TheFileName As String, ByVal TheSize As Long, ByVal TheFileDate As Date, ByVal TheXMLMetadata As String)
        Folder = TheFolder
        FileName = TheFileName
        Size = TheSize
        FileDate = TheFileDate
        IsTrusted = True

        ' Going through the Schema setter hooks the schema's change events and adds it to the
        ' database.
        Schema = DalbeBex.Library.Schema.Schema.ParseXML(TheXMLMetadata)

        If System.IO.File.Exists(FullPath) Then BaseFileStream = New BaseFileStream(FullPath, False)
    End Sub

    Public Sub New()
        ' Each name mixes GetHashCode with NowMS, and the lock is taken on the resulting string
        ' object.
        SyncRead = "File.Read." & GetHashCode.ToString() & NowMS.ToString()
        SyncWrite = "File.Write." & GetHashCode.ToString() & NowMS.ToString()

        ' Created here so a new File always has an AltSources; Deserialize replaces it with one
        ' read from the stream.
        AltSources = New AltSources(Me)
    End Sub

    Public Property IsTrusted() As Boolean
        Get
            Dim TheRV As Boolean

            SyncLock SyncRead
                TheRV = MyIsTrusted
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Boolean)
            ' Every setter takes SyncWrite before SyncRead, in that order, so writers exclude each
            ' other while readers wait only for the short inner section.
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyIsTrusted = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property SortBy() As SortByEnum
        Get
            Dim TheRV As SortByEnum

            SyncLock SyncRead
                TheRV = MySortBy
            End SyncLock

            Return TheRV
        End Get
        Set(ByVal value As SortByEnum)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MySortBy = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property DownloadID() As Integer
        Get
            Dim TheRV As Integer

            SyncLock SyncRead
                TheRV = MyDownloadID
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Integer)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyDownloadID = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property WWWUri() As Uri
        Get
            Dim TheRV As Uri

            SyncLock SyncRead
                TheRV = MyWWWURI
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Uri)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyWWWURI = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property FileDate() As Date
        Get
            Dim TheRV As Date

            SyncLock SyncRead
                TheRV = MyFileDate
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Date)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyFileDate = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property Size() As Long
        Get
            Dim TheRV As Long

            SyncLock SyncRead
                TheRV = MySize
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Long)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MySize = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property Folder() As Folder
        Get
            Dim TheRV As Folder

            SyncLock SyncRead
                TheRV = MyFolder
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Folder)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyFolder = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property FileName() As String
        Get
            Dim TheRV As String

            SyncLock SyncRead
                TheRV = MyFileName
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As String)
            SyncLock SyncWrite
                SyncLock SyncRead
                    ' The old name leaves the database index before the change and the new name
                    ' joins it after; a Nothing on either side skips that call, so the first
                    ' assignment only adds.
                    If MyFileName IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveFileName(Me)

                    MyFileName = value

                    If MyFileName IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.AddFileName(Me)
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property FullPath() As String
        Get
            Dim TheRV As String

            SyncLock SyncRead
                ' Joined with a backslash, e.g. folder "C:\Share" and name "a.mp3" give
                ' "C:\Share\a.mp3"; a Nothing MyFolder makes this throw.
                TheRV = MyFolder.MyFolder & "\" & MyFileName
            End SyncLock

            Return TheRV
        End Get
    End Property

    Public Property SHA1() As URN
        Get
            Dim TheRV As URN

            SyncLock SyncRead
                TheRV = MySHA1
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As URN)
            SyncLock SyncWrite
                SyncLock SyncRead
                    ' If we're just re-adding the same values return as there's nothing to do
                    If value Is MySHA1 Then Exit Property

                    ' If it's changed then remove the old entries
                    If MySHA1 IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveURNs(Me, MySHA1)


                    MySHA1 = value

                    If MySHA1 IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.AddURNs(Me, MySHA1)

                    ' Raised even when value is Nothing, that is, when the hash has just been
                    ' cleared.
                    RaiseEvent URNAdded(value, Me)

                    ' Once both hashes are known, a fresh URNbp is built from them; the BP setter
                    ' then finds both set and does not call back into these setters.
                    If TTR IsNot Nothing And SHA1 IsNot Nothing Then BP = New URNbp(MySHA1, MyTTR)
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property TTR() As URN
        Get
            Dim TheRV As URN

            SyncLock SyncRead
                TheRV = MyTTR
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As URN)
            SyncLock SyncWrite
                SyncLock SyncRead
                    ' If we're just re-adding the same values return as there's nothing to do
                    If value Is MyTTR Then Exit Property

                    ' If it's changed then remove the old entries
                    If MyTTR IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveURNs(Me, MyTTR)


                    MyTTR = value

                    If MyTTR IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.AddURNs(Me, MyTTR)

                    RaiseEvent URNAdded(value, Me)

                    If TTR IsNot Nothing And SHA1 IsNot Nothing Then BP = New URNbp(MySHA1, MyTTR)
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property BP() As URNbp
        Get
            Dim TheRV As URNbp

            SyncLock SyncRead
                TheRV = MyBP
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As URNbp)
            SyncLock SyncWrite
                SyncLock SyncRead
                    If value Is MyBP Then Exit Property

                    MyBP = value

                    RaiseEvent URNAdded(value, Me)

                    ' Fills in whichever hash the URNbp carries that this File lacks. Trace with
                    ' neither hash set: TTR is set first, and with SHA1 still Nothing no rebuild
                    ' happens. SHA1's setter then sees both hashes and replaces MyBP with a new
                    ' URNbp built from them, raising URNAdded a second time.
                    If TTR Is Nothing Then TTR = MyBP.TTR
                    If SHA1 Is Nothing Then SHA1 = MyBP.SHA1
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property Schema() As Schema.Schema
        Get
            Dim TheRV As Schema.Schema

            SyncLock SyncRead
                TheRV = MySchema
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Schema.Schema)
            SyncLock SyncWrite
                SyncLock SyncRead
                    ' The old schema is unhooked and its database entry dropped before
                    ' replacement, so its later edits no longer touch this file's index.
                    If MySchema IsNot Nothing Then
                        RemoveHandler MySchema.SchemaToBeChanged, AddressOf SchemaToBeChanged
                        RemoveHandler MySchema.SchemaChanged, AddressOf SchemaChanged
                        _Module.LibraryService.MySQL.MyDB.RemoveSchema(Me, MySchema)
                    End If

                    MySchema = value

                    If MySchema IsNot Nothing Then
                        AddHandler MySchema.SchemaToBeChanged, AddressOf SchemaToBeChanged
                        AddHandler MySchema.SchemaChanged, AddressOf SchemaChanged
                        _Module.LibraryService.MySQL.MyDB.AddSchema(Me, MySchema)
                    End If
                End SyncLock
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The schema raises this before an edit, so its old entry is removed; SchemaChanged adds the
    ''' edited values back afterwards.
    ''' </summary>
    Private Sub SchemaToBeChanged()
        If MySchema IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveSchema(Me, MySchema)
    End Sub

    Private Sub SchemaChanged()
        If MySchema IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.AddSchema(Me, MySchema)
    End Sub

    Public Property AltSources() As AltSources
        Get
            Dim TheRV As AltSources

            SyncLock SyncRead
                TheRV = MyAltSources
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As AltSources)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyAltSources = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    Public Property Type() As FileTypeEnum
        Get
            Dim TheRV As FileTypeEnum

            SyncLock SyncRead
                TheRV = MyType
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As FileTypeEnum)
            SyncLock Me
                ' If changing from not-complete to complete
                If MyType <> FileTypeEnum.Complete And value = FileTypeEnum.Complete Then
                    ' If trying to set file as complete, but have no SHA1 or TTR, then build the hashes
                    If SHA1 Is Nothing Or TTR Is Nothing Then
                        ' MyType is set before BuildHash is called, and ValidParts is left as it
                        ' was on this path.
                        MyType = value

                        _Module.LibraryService.MyHashBuilder.BuildHash(Me)

                        Exit Property
                    Else
                        ValidParts = Nothing
                    End If
                End If

                ' If changing from not-partial to partial
                If MyType <> FileTypeEnum.Incomplete And value = FileTypeEnum.Incomplete Then
                    ' A fresh ValidParts starts each Incomplete period; setting Incomplete again
                    ' while already Incomplete keeps the existing one.
                    ValidParts = New ValidParts
                End If

                MyType = value

            End SyncLock
        End Set
    End Property

    Public Property TigerTree() As Hash.Tiger.Tree
        Get
            Dim TheRV As Hash.Tiger.Tree

            SyncLock SyncRead
                TheRV = MyTigerTree
            End SyncLock

            Return TheRV
        End Get

        Set(ByVal value As Hash.Tiger.Tree)
            SyncLock SyncWrite
                SyncLock SyncRead
                    MyTigerTree = value
                End SyncLock
            End SyncLock
        End Set
    End Property

    ' **************************************************
    '  File Management
    ' **************************************************

    Public Sub CreateFile()
        SyncLock SyncWrite
            ' Fails when a stream is already open, for example after Initialize found the file on
            ' disk.
            If BaseFileStream IsNot Nothing Then Throw New Exception("Cannot create new file, already exists.")

            BaseFileStream = New BaseFileStream(FullPath, True)
        End SyncLock
    End Sub

    Public Sub AddMetadata(ByVal TheXMLMetadata As String)
        ' Replaces any existing schema through the setter, which also updates the database.
        Schema = DalbeBex.Library.Schema.Schema.ParseXML(TheXMLMetadata)
    End Sub

    Public Sub Move(ByVal TheNewFolder As Folder, Optional ByVal TheNewFileType As FileTypeEnum = FileTypeEnum.Undefined, Optional ByVal TheNewFileName As String = "")
        ' This is decided before any locks are taken. Locks go the shared move lock, old folder,
        ' new folder, then SyncWrite.
        Dim SameFolder As Boolean = MyFolder Is TheNewFolder

        SyncLock MoveLock
        SyncLock MyFolder
            SyncLock TheNewFolder
                SyncLock SyncWrite
                    ' Checked under SyncWrite, which Dispose also holds, so a Dispose that has
                    ' finished is always seen here.
                    If IsDisposed Then Throw New ObjectDisposedException(Me.GetType.ToString)

                    ' Keep state if undefined given
                    If TheNewFileType = FileTypeEnum.Undefined Then TheNewFileType = Type

                    ' If new name not given use old one
                    If TheNewFileName = "" Then TheNewFileName = FileName

                    ' Type changes before the disk move, while Folder and FileName still hold the
                    ' old location.
                    Type = TheNewFileType

                    BaseFileStream.Move(TheNewFolder.MyFolder & "\" & TheNewFileName)
                End SyncLock

                ' Uses the old MyFolder, since Folder is reassigned only below; skipped when
                ' renaming within the same folder.
                If SameFolder = False Then MyFolder.RemoveFile(Me)

                SyncLock SyncWrite
                    Folder = TheNewFolder
                    ' FileName's setter moves the name within the database index.
                    FileName = TheNewFileName

                    Dim f As New FileInfo(FullPath)
                    ' FileDate becomes the creation time of the file at its new path.
                    FileDate = f.CreationTime
                End SyncLock

                ' MyFolder is now the new folder, so the File joins it after leaving the old one.
                If SameFolder = False Then MyFolder.AddFile(Me)

            End SyncLock
        End SyncLock
        End SyncLock
    End Sub

    Public Sub MoveUnique(ByVal TheNewFolder As Folder, Optional ByVal TheNewFileType As FileTypeEnum = FileTypeEnum.Undefined)
        Dim FileOnly As String
        Dim NewFileName As String
        Dim Path As String
        Dim i As Integer

        SyncLock SyncWrite
            FileOnly = FileName

            Path = TheNewFolder.MyFolder

            NewFileName = FileOnly

            ' Inserts a counter before the extension until the name is free, e.g. "song.mp3"
            ' becomes "song (1).mp3", then "song (2).mp3" if that also exists; a name without an
            ' extension gets the counter at the end.
            If System.IO.File.Exists(Path & "\" & NewFileName) Then
                i = 1

                Do
                    NewFileName = System.IO.Path.GetFileNameWithoutExtension(FileOnly) & " (" & i & ")" & System.IO.Path.GetExtension(FileOnly)

                    i += 1
                Loop Until System.IO.File.Exists(Path & "\" & NewFileName) = False
            End If
        End SyncLock

        ' Called after SyncWrite is released, because Move must take MoveLock and the folder locks
        ' before SyncWrite.
        Move(TheNewFolder, TheNewFileType, NewFileName)
    End Sub

    Public Sub Delete()
        SyncLock SyncWrite
            ' The stream is closed before the disk file is deleted; the existence check skips
            ' deletion when the file is already gone.
            If BaseFileStream IsNot Nothing Then BaseFileStream.Close()

            If System.IO.File.Exists(FullPath) = True Then System.IO.File.Delete(FullPath)
        End SyncLock
    End Sub

    ' **************************************************
    '  Peer-Related Functions
    ' **************************************************

    Public Function GetRequestURL() As String
        Dim TheRV As String
        Dim TheURN As URN

        SyncLock SyncWrite
            If SHA1 IsNot Nothing Then
                TheURN = SHA1
            ElseIf TTR IsNot Nothing Then
                TheURN = TTR
            Else
                Return ""
            End If

            TheRV = "http://" & NetworkCore.LocalIPEndPoint.ToString & "/uri-res/N2R?" & TheURN.ToString
        End SyncLock

        Return TheRV
    End Function

    ' **************************************************
    '  Serialization Functions
    ' **************************************************

    Public Sub Serialize(ByVal FileObjStream As IO.Stream) Implements ISerializable.Serialize
        Dim TheSW As BinaryWriter
        Dim DoesSchemaExist As Byte

        SyncLock SyncRead
            ' Layout: FileName, Size, FileDate as Int64 file time, SHA1 and TTR text (empty when
            ' absent), Type as Int32, DownloadID, IsTrusted, WWWUri text and a schema flag byte.
            ' The schema class name and data follow when the flag is set, then ValidParts for
            ' Incomplete files, then AltSources; Deserialize reads them in the same order.
            TheSW = New BinaryWriter(FileObjStream)
            TheSW.Write(FileName)
            TheSW.Write(Size)
            TheSW.Write(FileDate.ToFileTime)
            If SHA1 IsNot Nothing Then
                TheSW.Write(SHA1.ToString)
            Else
                TheSW.Write("")
            End If
            If TTR IsNot Nothing Then
                TheSW.Write(TTR.ToString)
            Else
                TheSW.Write("")
            End If
            TheSW.Write(CInt(Type))
            TheSW.Write(DownloadID)
            TheSW.Write(IsTrusted)
            If Not MyWWWURI Is Nothing Then TheSW.Write(MyWWWURI.ToString) Else TheSW.Write("")

            If Schema Is Nothing Then
                DoesSchemaExist = 0
            Else
                DoesSchemaExist = 1
            End If

            ' A value of 1 means the class name and schema data follow, and Deserialize checks for
            ' exactly 1.
            TheSW.Write(DoesSchemaExist)
            If DoesSchemaExist = 1 Then
                ' Only the class name without its namespace is written; Deserialize maps it back
                ' through a fixed list of names.
                TheSW.Write(Schema.GetType.Name)
                ' Flushed so everything written through TheSW reaches the stream before the nested
                ' object writes to FileObjStream directly.
                TheSW.Flush()
                Schema.Serialize(FileObjStream)
            End If

            ' Written only for Incomplete files, matching the condition under which Deserialize
            ' reads it.
            If Type = FileTypeEnum.Incomplete Then
                TheSW.Flush()
                ValidParts.Serialize(FileObjStream)
            End If

            TheSW.Flush()
            AltSources.Serialize(FileObjStream)
        End SyncLock
    End Sub

    Public Sub Deserialize(ByVal TheFolder As Folder, ByVal FileObjStream As IO.Stream)
        ' Set on the field, bypassing the setter, so FullPath works once FileName has been read.
        MyFolder = TheFolder
        Deserialize(FileObjStream)

        If System.IO.File.Exists(FullPath) Then BaseFileStream = New BaseFileStream(FullPath, False)
    End Sub

    Private Sub Deserialize(ByVal FileObjStream As IO.Stream) Implements ISerializable.Deserialize
        Dim TheSR As BinaryReader
        Dim SchemaType As String
        Dim DoesSchemaExist As Byte
        Dim StrField As String

        TheSR = New BinaryReader(FileObjStream)
        ' Each field goes through its property setter, so reading also registers the name and
        ' hashes in the database and raises URNAdded; once both hashes are read, the URNbp is
        ' rebuilt.
        FileName = TheSR.ReadString
        Size = TheSR.ReadInt64
        FileDate = Date.FromFileTime(TheSR.ReadInt64)
        StrField = TheSR.ReadString
        ' An empty string marks an absent hash, as Serialize writes it.
        If StrField <> "" Then SHA1 = New URN(StrField)
        StrField = TheSR.ReadString
        If StrField <> "" Then TTR = New URN(StrField)

        ' The Type setter runs here. Incomplete creates a ValidParts that is replaced below by the
        ' one from the stream; Complete with a hash missing calls BuildHash.
        Type = CType(TheSR.ReadInt32, FileTypeEnum)
        DownloadID = TheSR.ReadInt32
        IsTrusted = TheSR.ReadBoolean
        StrField = TheSR.ReadString
        If StrField <> "" Then WWWUri = New Uri(StrField)
        DoesSchemaExist = TheSR.ReadByte

        If DoesSchemaExist = 1 Then
            SchemaType = TheSR.ReadString

            ' A name not listed leaves Schema unset and its bytes unread, so the reads below would
            ' start inside the schema data. Every schema class Serialize can write is listed.
            Select Case SchemaType
                Case "Application" : Schema = New DalbeBex.Library.Schema.Application(FileObjStream)
                Case "Audio" : Schema = New DalbeBex.Library.Schema.Audio(FileObjStream)
                Case "Book" : Schema = New DalbeBex.Library.Schema.Book(FileObjStream)
                Case "Image" : Schema = New DalbeBex.Library.Schema.Image(FileObjStream)
                Case "None" : Schema = New DalbeBex.Library.Schema.None(FileObjStream)
                Case "Rom" : Schema = New DalbeBex.Library.Schema.Rom(FileObjStream)
                Case "Video" : Schema = New DalbeBex.Library.Schema.Video(FileObjStream)
                Case "WordProcessing" : Schema = New DalbeBex.Library.Schema.WordProcessing(FileObjStream)
            End Select

        End If

        If Type = FileTypeEnum.Incomplete Then
            ValidParts = New DalbeBex.Library.ValidParts(FileObjStream)
        End If

        ' Replaces the AltSources made in New with the one read from the stream.
        AltSources = New AltSources(FileObjStream, Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock SyncWrite
            ' IsDisposed is set first, so any Move that takes SyncWrite afterwards throws.
            IsDisposed = True

            RaiseEvent ObjectDisposed(Me)

            If BaseFileStream IsNot Nothing Then BaseFileStream.Dispose()

            ' Works on the fields directly and removes each database entry the setters added.
            If MyFileName IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveFileName(Me)

            If MySchema IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveSchema(Me, MySchema)

            If MySHA1 IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveURNs(Me, MySHA1)
            If MyTTR IsNot Nothing Then _Module.LibraryService.MySQL.MyDB.RemoveURNs(Me, MyTTR)
        End SyncLock
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim TheFile As File = CType(obj, File)

        ' SortBy of the current instance picks the key, and obj must be a File or CType throws.
        ' Names compare without case, e.g. "a.txt" against "A.TXT" gives 0.
        Select Case SortBy
            Case SortByEnum.Filename
                Return String.Compare(FileName, TheFile.FileName, True)
        End Select

    End Function
End Class

''' <summary>
''' Compares a File with a plain name string rather than two Files, so x must be a File and y a
''' String.
''' </summary>
Public Class FileComparer
    Implements IComparer

    Public CompareType As CompareTypeEnum

    Public Enum CompareTypeEnum
        FileToFilenameByFileName
    End Enum

    ''' <summary>
    ''' Leaves CompareType at its default, the enum's only member, FileToFilenameByFileName.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal TheCompareType As CompareTypeEnum)
        CompareType = TheCompareType
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Select Case CompareType
            Case CompareTypeEnum.FileToFilenameByFileName
                Dim Fil As File = CType(x, File)
                Dim Str As String = CType(y, String)

                ' String.CompareTo is case-sensitive and uses the current culture, unlike
                ' File.CompareTo, which ignores case; here "A.txt" and "a.txt" are not equal.
                Return Fil.FileName.CompareTo(Str)
        End Select
    End Function
End Class

End Namespace
