''' <summary>
''' Finds motion in successive decoded frames (the decoders' BMP images, 24 or 32 bits). Each frame
''' is brought to a grid of 40 x 30 cells, 4 x 4 sample points each, and compared with a
''' background that follows the frames over history frames. A cell moves when a quarter of its
''' points differ from the background by more than the sensitivity allows; masked cells never move.
''' The largest group of touching moving cells is the moving object.
''' </summary>
Public Class cMotionDetector

    Private Const COLUMNS As Integer = 40
    Private Const ROWS As Integer = 30
    Private Const POINTS As Integer = 4
    Private Const POINTCOLUMNS As Integer = COLUMNS * POINTS
    Private Const POINTROWS As Integer = ROWS * POINTS

    Private threshold As Double = 29
    Private minimumsize As Integer = 20
    Private history As Integer = 30
    Private mask(COLUMNS * ROWS \ 8 - 1) As Byte
    Private background() As Double
    Private objectsize As Integer

    ''' <summary>
    ''' sensitivity 0-100 (100 finds the faintest change), objectsize the cells an object needs to
    ''' count as motion, history the frames over which the background follows the picture.
    ''' </summary>
    Public Sub SetupMotion(ByVal sensitivity As Integer, ByVal objectsize As Integer, ByVal history As Integer)
        threshold = 5 + (100 - Math.Max(0, Math.Min(100, sensitivity))) * 0.6
        minimumsize = Math.Max(1, objectsize)
        Me.history = Math.Max(1, history)
    End Sub

    ''' <summary>
    ''' 150 bytes, one bit a cell: cells row by row from the top left, the first cell in the highest
    ''' bit. A set bit masks the cell out.
    ''' </summary>
    Public Sub SetupMask(ByVal mask() As Byte)
        Me.mask = CType(mask.Clone(), Byte())
    End Sub

    Public Sub ProcessFrame(ByVal bitmap() As Byte, ByVal timestamp As Long)
        Dim frame() As Double = samplepoints(bitmap)
        If frame Is Nothing Then Exit Sub
        If background Is Nothing Then
            background = frame
            objectsize = 0
            Exit Sub
        End If
        Dim changes(COLUMNS * ROWS - 1) As Integer
        For i As Integer = 0 To frame.Length - 1
            If Math.Abs(frame(i) - background(i)) > threshold Then
                changes(((i \ POINTCOLUMNS) \ POINTS) * COLUMNS + (i Mod POINTCOLUMNS) \ POINTS) += 1
            End If
            background(i) += (frame(i) - background(i)) / history
        Next
        Dim moving(COLUMNS * ROWS - 1) As Boolean
        For c As Integer = 0 To moving.Length - 1
            moving(c) = changes(c) >= POINTS * POINTS \ 4 AndAlso (mask(c \ 8) And (128 >> (c Mod 8))) = 0
        Next
        objectsize = largestobject(moving)
    End Sub

    ''' <summary>
    ''' running is the size in cells of the moving object in the last frame; events is the size
    ''' that makes it motion. A motion event runs while running is at least events.
    ''' </summary>
    Public Sub GetMotionResults(ByRef events As Integer, ByRef running As Integer)
        events = minimumsize
        running = objectsize
    End Sub

    ''' <summary>The frame's luminance averaged over each sample point, or Nothing for no bitmap.</summary>
    Private Shared Function samplepoints(ByVal bitmap() As Byte) As Double()
        If bitmap Is Nothing OrElse bitmap.Length < 54 OrElse bitmap(0) <> 66 OrElse bitmap(1) <> 77 Then Return Nothing
        Dim dataoffset As Integer = BitConverter.ToInt32(bitmap, 10)
        Dim width As Integer = BitConverter.ToInt32(bitmap, 18)
        Dim height As Integer = BitConverter.ToInt32(bitmap, 22)
        Dim pixelsize As Integer = BitConverter.ToInt16(bitmap, 28) \ 8
        Dim topdown As Boolean = height < 0
        height = Math.Abs(height)
        Dim rowsize As Integer = (width * pixelsize + 3) And Not 3
        If width <= 0 OrElse height = 0 OrElse (pixelsize <> 3 And pixelsize <> 4) OrElse dataoffset + CLng(rowsize) * height > bitmap.Length Then Return Nothing

        Dim sums(POINTCOLUMNS * POINTROWS - 1) As Double
        Dim counts(sums.Length - 1) As Integer
        For y As Integer = 0 To height - 1
            Dim row As Integer = dataoffset + rowsize * y
            Dim pointrow As Integer = (If(topdown, y, height - 1 - y) * POINTROWS \ height) * POINTCOLUMNS
            For x As Integer = 0 To width - 1
                Dim p As Integer = row + x * pixelsize
                Dim index As Integer = pointrow + x * POINTCOLUMNS \ width
                sums(index) += bitmap(p) * 0.114 + bitmap(p + 1) * 0.587 + bitmap(p + 2) * 0.299
                counts(index) += 1
            Next
        Next
        For i As Integer = 0 To sums.Length - 1
            If counts(i) > 0 Then sums(i) /= counts(i)
        Next
        Return sums
    End Function

    ''' <summary>The number of cells in the largest group of moving cells that touch side by side.</summary>
    Private Shared Function largestobject(ByVal moving() As Boolean) As Integer
        Dim largest As Integer
        Dim pending As New Stack(Of Integer)
        For start As Integer = 0 To moving.Length - 1
            If Not moving(start) Then Continue For
            Dim size As Integer = 0
            moving(start) = False
            pending.Push(start)
            Do While pending.Count > 0
                Dim c As Integer = pending.Pop()
                size += 1
                For Each n As Integer In {If(c Mod COLUMNS > 0, c - 1, -1), If(c Mod COLUMNS < COLUMNS - 1, c + 1, -1), c - COLUMNS, c + COLUMNS}
                    If n >= 0 AndAlso n < moving.Length AndAlso moving(n) Then
                        moving(n) = False
                        pending.Push(n)
                    End If
                Next
            Loop
            largest = Math.Max(largest, size)
        Next
        Return largest
    End Function

End Class
