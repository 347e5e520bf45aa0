' Stand-in for the C1.C1Zip zip archive classes (C1ZipFile, its Entries, an entry's FileName and OpenReader) that
' BIMLVContainer calls. The entries are held in memory and read and written by System.IO.Compression.
Namespace C1.C1Zip

    Public Class C1ZipFile

        Private _FileName As String
        Private _Stream As Stream
        Private _Entries As New C1ZipEntryCollection

        ''' <summary>
        ''' ACreate True starts a new, empty archive for AFileName; False opens the archive there for
        ''' reading and writing. The archive is written on Close.
        ''' </summary>
        Public Sub New(AFileName As String, ACreate As Boolean)
            _FileName = AFileName
            If Not ACreate Then
                Using LStream As New FileStream(AFileName, FileMode.Open, FileAccess.Read)
                    LoadEntries(LStream)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Builds the archive on AStream, which Close writes to and closes. With ACreate False the
        ''' entries already on the stream are read first.
        ''' </summary>
        Public Sub New(AStream As Stream, ACreate As Boolean)
            _Stream = AStream
            If Not ACreate Then LoadEntries(AStream)
        End Sub

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return _Entries
            End Get
        End Property

        ''' <summary>
        ''' Writes every entry into the archive and closes its stream. Further calls do nothing.
        ''' </summary>
        Public Sub Close()
            If IsNothing(_Stream) AndAlso Not String.IsNullOrEmpty(_FileName) Then
                _Stream = New FileStream(_FileName, FileMode.Create, FileAccess.Write)
            End If
            If IsNothing(_Stream) Then Return
            If _Stream.CanSeek Then _Stream.SetLength(0)
            Using LArchive As New ZipArchive(_Stream, ZipArchiveMode.Create, True)
                For Each LEntry As C1ZipEntry In _Entries
                    Using LTarget As Stream = LArchive.CreateEntry(LEntry.FileName).Open
                        LTarget.Write(LEntry.Data, 0, LEntry.Data.Length)
                    End Using
                Next
            End Using
            _Stream.Close()
            _Stream = Nothing
            _FileName = Nothing
        End Sub

        Private Sub LoadEntries(AStream As Stream)
            Using LArchive As New ZipArchive(AStream, ZipArchiveMode.Read, True)
                For Each LEntry As ZipArchiveEntry In LArchive.Entries
                    Using LSource As Stream = LEntry.Open
                        _Entries.Add(LSource, LEntry.FullName)
                    End Using
                Next
            End Using
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Implements IEnumerable(Of C1ZipEntry)

        Private _Items As New List(Of C1ZipEntry)

        Default Public ReadOnly Property Item(AIndex As Integer) As C1ZipEntry
            Get
                Return _Items(AIndex)
            End Get
        End Property

        ''' <summary>
        ''' Position of the entry with exactly this name, or -1 when there is none.
        ''' </summary>
        Public Function IndexOf(AName As String) As Integer
            Return _Items.FindIndex(Function(LEntry) String.Equals(LEntry.FileName, AName, StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Copies AStream from its current position at once, so the caller may reuse or close it.
        ''' An entry of the same name is replaced.
        ''' </summary>
        Public Sub Add(AStream As Stream, AName As String)
            Dim LData As New MemoryStream
            AStream.CopyTo(LData)
            Dim LEntry As New C1ZipEntry(AName, LData.ToArray)
            Dim LIndex As Integer = IndexOf(AName)
            If LIndex > -1 Then
                _Items(LIndex) = LEntry
            Else
                _Items.Add(LEntry)
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of C1ZipEntry) Implements IEnumerable(Of C1ZipEntry).GetEnumerator
            Return _Items.GetEnumerator
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _Items.GetEnumerator
        End Function
    End Class

    Public Class C1ZipEntry

        Public ReadOnly FileName As String
        Friend ReadOnly Data As Byte()

        Friend Sub New(AFileName As String, AData As Byte())
            FileName = AFileName
            Data = AData
        End Sub

        ''' <summary>
        ''' A new read-only stream over the entry's content.
        ''' </summary>
        Public Function OpenReader() As Stream
            Return New MemoryStream(Data, False)
        End Function
    End Class

End Namespace
