' Each tile cuts one piece from a source picture, labels it and draws it at a fixed board cell.
' The cell comes from Number and never changes, while Position and Image are reassigned as pieces
' slide between tiles. The highest Position marks the gap.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Point

Namespace SlidePuzzle
Public Class Tile
    Private _Coords As Point
    Private _Image As Bitmap
    Private _Position As Integer = 0
    Private _X, _Y As Integer

    Public ReadOnly Property X() As Integer
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Y() As Integer
        Get
            Return _Y
        End Get
    End Property

    Public Property Image() As Bitmap
        Get
            Return _Image
        End Get
        Set(ByVal Value As Bitmap)
            _Image = Value
        End Set
    End Property

    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal Value As Integer)
            _Position = Value
        End Set
    End Property


    Sub New(ByVal Number As Integer, ByVal Loc As Integer, ByVal Image As Bitmap, ByVal TileWidth As Integer, ByVal TileHeight As Integer, ByVal BoardDim As Integer)
        Dim rSource As New Rectangle(0, 0, TileWidth, TileHeight)
        Dim rDest As New Rectangle(0, 0, TileWidth, TileHeight)
        Dim g As Graphics
        Dim myFont As New Font("Impact", 15, FontStyle.Regular)
        Dim xpos, ypos As Integer

        ' Row and column of the fixed cell: Number 6 on a 4-wide board gives row 1, column 2.
        ypos = CInt(Int(Number / BoardDim))
        xpos = Number - (ypos * BoardDim)
        _X = xpos
        _Y = ypos
        xpos = xpos * TileWidth
        ypos = ypos * TileHeight

        _Coords = New Point(xpos, ypos)
        _Position = Loc
        ' The source cut comes from Loc instead, so Loc 5 on a 4-wide board copies the piece from
        ' column 1, row 1.
        ypos = CInt(Int(Loc / BoardDim))
        xpos = Loc - (ypos * BoardDim)
        xpos = xpos * TileWidth
        ypos = ypos * TileHeight
        rSource.Y = ypos
        rSource.X = xpos

        _Image = New Bitmap(TileWidth, TileHeight, PixelFormat.Format32bppRgb)
        g = Graphics.FromImage(_Image)
        g.DrawImage(Image, rDest, rSource, GraphicsUnit.Pixel)
        ' The label is Loc, the cell where this piece belongs when solved.
        g.DrawString(CStr(Loc), myFont, Brushes.White, 0, 0)
        myFont.Dispose()
        g.Dispose()

    End Sub

    Public Sub Draw(ByVal g As Graphics, ByVal BoardDim As Integer)
        ' The gap piece, BoardDim squared minus one, is never drawn.
        If _Position <> ((BoardDim * BoardDim) - 1) Then
            g.DrawImage(_Image, _Coords)
        End If

    End Sub

End Class
End Namespace
