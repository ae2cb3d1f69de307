' Stand-in for the fingerprint engine, which can't be had here: the prints, users, results and
' error of its API, with only the members that the two samples call.

Namespace Innovatrics.IEngine

    Public Enum FingerPosition
        UNKNOWN
        LEFT_INDEX
        RIGHT_INDEX
    End Enum

    Public Enum TemplateFormat
        IENGINE
    End Enum

    Public Enum ErrorCode
        NOT_CONNECTED = 1
        BAD_DATABASE = 2
        NO_SUCH_USER = 3
    End Enum

    Public Class IEngineException
        Inherits Exception

        Public ReadOnly Code As ErrorCode

        Public Sub New(message As String, code As ErrorCode)
            MyBase.New(message)
            Me.Code = code
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return Code
            End Get
        End Property
    End Class

    Public Class Fingerprint
        ' Features: the grey image reduced to Grid x Grid mean levels, row by row.
        Friend Const Grid As Integer = 64
        ' Two prints are compared at every shift of up to MaxShift cells each way.
        Private Const MaxShift As Integer = 4

        Public ReadOnly Image As Bitmap
        Public ReadOnly Position As FingerPosition
        Friend ReadOnly Features(Grid * Grid - 1) As Byte

        Public Sub New(image As Bitmap)
            Me.New(image, FingerPosition.UNKNOWN)
        End Sub

        Public Sub New(image As Bitmap, position As FingerPosition)
            Me.Image = image
            Me.Position = position
            Dim sums(Features.Length - 1), counts(Features.Length - 1) As Integer
            For y = 0 To image.Height - 1
                For x = 0 To image.Width - 1
                    Dim c = image.GetPixel(x, y)
                    Dim cell = (y * Grid \ image.Height) * Grid + x * Grid \ image.Width
                    sums(cell) += (CInt(c.R) + c.G + c.B) \ 3
                    counts(cell) += 1
                Next
            Next
            For i = 0 To Features.Length - 1
                Features(i) = CByte(sums(i) \ Math.Max(counts(i), 1))
            Next
        End Sub

        ' Similarity from 0 to 100: the best correlation of the two grids over the shifts.
        Friend Function Score(other As Fingerprint) As Integer
            Dim best As Double = 0
            For dy = -MaxShift To MaxShift
                For dx = -MaxShift To MaxShift
                    best = Math.Max(best, Correlation(other, dx, dy))
                Next
            Next
            Return CInt(Math.Round(best * 100))
        End Function

        ' Pearson correlation of this grid's cell (x, y) with other's cell (x - dx, y - dy), over
        ' the cells that overlap.
        Private Function Correlation(other As Fingerprint, dx As Integer, dy As Integer) As Double
            Dim n, sa, sb, saa, sbb, sab As Double
            For y = Math.Max(0, dy) To Grid - 1 + Math.Min(0, dy)
                For x = Math.Max(0, dx) To Grid - 1 + Math.Min(0, dx)
                    Dim a As Double = Features(y * Grid + x)
                    Dim b As Double = other.Features((y - dy) * Grid + x - dx)
                    n += 1 : sa += a : sb += b : saa += a * a : sbb += b * b : sab += a * b
                Next
            Next
            Dim va = saa - sa * sa / n, vb = sbb - sb * sb / n
            If va <= 0 OrElse vb <= 0 Then Return 0
            Return (sab - sa * sb / n) / Math.Sqrt(va * vb)
        End Function
    End Class

    Public Class User
        Public ReadOnly Fingerprints As New List(Of Fingerprint)
        Public CustomData As Byte()
        ' The ID under which the connected database holds this user; 0 when it holds none.
        Friend Id As Integer

        Public Sub Add(fp As Fingerprint)
            Fingerprints.Add(fp)
        End Sub

        ' The features of the user's prints, one after another.
        Public Function ExportTemplate(format As TemplateFormat) As Byte()
            Return Fingerprints.SelectMany(Function(fp) fp.Features).ToArray()
        End Function
    End Class

    Public Class MatchResult
        Public Valid As Boolean
        Public Score As Integer
    End Class

    ' A registered print that a search found: the user's ID and the print's index in that user's
    ' Fingerprints.
    Public Class SearchMatch
        Inherits MatchResult
        Public Id As Integer
        Public Index As Integer
    End Class

    Public Class SearchResult
        Public ReadOnly Best As New SearchMatch()
    End Class

End Namespace
