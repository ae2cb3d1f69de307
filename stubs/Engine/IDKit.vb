' Stand-in for the fingerprint engine, which can't be had here: its main class, which matches
' prints and keeps registered users in a database file of its own format.

Namespace Innovatrics.IEngine

    Public Class IDKit
        ' A match or a search hit is valid from this score on.
        Private Const Threshold As Integer = 50
        ' The first four bytes of a database file: "FPDB".
        Private Const Magic As Integer = &H42445046

        Private Shared ReadOnly instance As New IDKit()
        Private path As String
        ' The users held in the file at path, in the order of their IDs; Nothing until Connect.
        Private users As List(Of User)

        Public Shared Function GetInstance() As IDKit
            Return instance
        End Function

        ' Compares the best pair of the two users' prints.
        Public Function Match(user1 As User, user2 As User) As MatchResult
            Dim result As New MatchResult()
            For Each a In user1.Fingerprints
                For Each b In user2.Fingerprints
                    result.Score = Math.Max(result.Score, a.Score(b))
                Next
            Next
            result.Valid = result.Score >= Threshold
            Return result
        End Function

        ' Opens the database file at path, creating an empty one when it is missing.
        Public Sub Connect(path As String)
            users = Nothing
            Me.path = path
            If File.Exists(path) Then
                users = Load()
            Else
                users = New List(Of User)
                Save()
            End If
        End Sub

        Public Sub ClearDatabase()
            Database.Clear()
            Save()
        End Sub

        ' Stores the user under the next free ID, counted from 1, and returns that ID.
        Public Function RegisterUser(user As User) As Integer
            user.Id = Database.Count + 1
            users.Add(user)
            Save()
            Return user.Id
        End Function

        ' The registered print that scores best against fp.
        Public Function Find(fp As Fingerprint) As SearchResult
            Dim result As New SearchResult()
            For Each u In Database
                For i = 0 To u.Fingerprints.Count - 1
                    Dim score = fp.Score(u.Fingerprints(i))
                    If score > result.Best.Score Then
                        result.Best.Score = score
                        result.Best.Id = u.Id
                        result.Best.Index = i
                    End If
                Next
            Next
            result.Best.Valid = result.Best.Score >= Threshold
            Return result
        End Function

        ' The registered print that scores best against any of the user's prints.
        Public Function Find(user As User) As SearchResult
            Dim result As New SearchResult()
            For Each fp In user.Fingerprints
                Dim found = Find(fp)
                If found.Best.Score > result.Best.Score Then result = found
            Next
            Return result
        End Function

        Public Function GetUser(id As Integer) As User
            Dim found = Database.Find(Function(u) u.Id = id)
            If found Is Nothing Then Throw New IEngineException("No user is registered under ID " & id, ErrorCode.NO_SUCH_USER)
            Return found
        End Function

        Private ReadOnly Property Database As List(Of User)
            Get
                If users Is Nothing Then Throw New IEngineException("No database is connected", ErrorCode.NOT_CONNECTED)
                Return users
            End Get
        End Property

        ' The file: Magic, the count of users, and for each its ID, custom data, count of prints and
        ' each print's position and PNG image; every count and length an Int32 before its items.
        Private Sub Save()
            Using w As New BinaryWriter(File.Create(path))
                w.Write(Magic)
                w.Write(users.Count)
                For Each u In users
                    w.Write(u.Id)
                    Dim data = If(u.CustomData, New Byte() {})
                    w.Write(data.Length)
                    w.Write(data)
                    w.Write(u.Fingerprints.Count)
                    For Each fp In u.Fingerprints
                        w.Write(CInt(fp.Position))
                        Dim image As New MemoryStream()
                        fp.Image.Save(image, Imaging.ImageFormat.Png)
                        w.Write(CInt(image.Length))
                        w.Write(image.ToArray())
                    Next
                Next
            End Using
        End Sub

        Private Function Load() As List(Of User)
            Using r As New BinaryReader(File.OpenRead(path))
                Try
                    If r.ReadInt32() = Magic Then
                        Dim stored As New List(Of User)
                        For n = 1 To r.ReadInt32()
                            Dim u As New User With {.Id = r.ReadInt32()}
                            u.CustomData = r.ReadBytes(r.ReadInt32())
                            For p = 1 To r.ReadInt32()
                                Dim position As FingerPosition = r.ReadInt32()
                                u.Add(New Fingerprint(New Bitmap(New MemoryStream(r.ReadBytes(r.ReadInt32()))), position))
                            Next
                            stored.Add(u)
                        Next
                        Return stored
                    End If
                Catch ex As EndOfStreamException
                End Try
            End Using
            Throw New IEngineException(path & " is not a fingerprint database", ErrorCode.BAD_DATABASE)
        End Function
    End Class

End Namespace
