Option Explicit On 
Option Strict On
Namespace SlidePuzzle

''' <summary>
''' Main form. Tiles is indexed by grid cell (row * BoardDim + column), and each cell's Position
''' says which piece of the picture it holds. The board is solved when every cell holds the piece
''' with its own index.
''' </summary>
Public Class frmSlidePuzzle

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Show()
        ' InitGame reads BoardDim, which is 4 until a New Game menu item changes it.
        InitGame()
    End Sub

    ''' <summary>
    ''' 49 slots cover the largest board, 7 x 7.
    ''' </summary>
    Private Tiles(48) As Tile
    Private StartDate As System.DateTime
    Private TotalMoves As Integer
    Private TileWidth, TileHeight As Integer
    Private BoardDim As Integer = 4

    <STAThread()> _
    Public Shared Sub Main()
        ' Run blocks until the main form closes.
        System.Windows.Forms.Application.Run(New frmSlidePuzzle)
        System.Windows.Forms.Application.Exit()

    End Sub

    Private Sub InitGame()
        Dim MyImage As Bitmap
        Dim tx, ty As Integer
        Dim cspath As String
        Dim Z As Double
        Dim i As Integer
        Dim rnd As New Random()
        cspath = System.AppDomain.CurrentDomain.BaseDirectory
        Dim di As New IO.DirectoryInfo(cspath)
        Dim aryFi As IO.FileInfo() = di.GetFiles("*.jpg")
        Dim aryFiInfo As IO.FileInfo
        ' This block of code will pick a random image from the location that the exe is.
        Dim rndImage As Integer
        ' The upper bound of Next is exclusive, so with 5 files this picks an index from 0 to 4.
        rndImage = rnd.Next(0, aryFi.GetUpperBound(0) + 1)
        i = 0

        For Each aryFiInfo In aryFi
            If rndImage = i Then
                MyImage = CType(Bitmap.FromFile(aryFiInfo.FullName), Bitmap)
                Exit For
            End If
            i = i + 1
        Next
        ' With no picture beside the exe, a blank one still gives a board of numbered tiles.
        If MyImage Is Nothing Then MyImage = New Bitmap(600, 480)
        '-------------------------------------

        ' If image is greater than certain size, we'll shrink it down.
        If MyImage.Height > 480 Or MyImage.Width > 600 Then
            ' The scale that fits both sides. For example, 800 x 600 gives Z = 0.75 and 600 x 450,
            ' and 400 x 800 gives Z = 0.6 and 240 x 480.
            Z = Math.Min(600.0 / MyImage.Size.Width, 480.0 / MyImage.Size.Height)
            Dim Loaded As Bitmap = MyImage
            MyImage = New Bitmap(Loaded, New Size(CInt(MyImage.Size.Width * Z), CInt(MyImage.Size.Height * Z)))
            Loaded.Dispose()
        End If
        '----------------------------------------------------

        ty = CInt(Int(MyImage.Height / BoardDim) * BoardDim)
        TileHeight = CInt(ty / BoardDim)
        tx = CInt(Int(MyImage.Width / BoardDim) * BoardDim)
        TileWidth = CInt(tx / BoardDim)
        PictureBoxOriginal.Visible = False
        PictureBoxScrambled.Visible = True
        PictureBoxOriginal.Left = 0
        PictureBoxOriginal.Top = 0
        If PictureBoxOriginal.Image IsNot Nothing Then PictureBoxOriginal.Image.Dispose()
        PictureBoxOriginal.Image = MyImage
        PictureBoxOriginal.Height = TileHeight * BoardDim
        PictureBoxOriginal.Width = TileWidth * BoardDim
        PictureBoxScrambled.Left = 0
        PictureBoxScrambled.Top = 0
        PictureBoxScrambled.Height = TileHeight * BoardDim
        PictureBoxScrambled.Width = TileWidth * BoardDim
        ClientSize = New Size(TileWidth * BoardDim, TileHeight * BoardDim)

        ' This is sized for 49 cells to match Tiles.
        Dim LocUsed(48) As Boolean
        Dim Loc As Integer
        StartDate = Now
        TotalMoves = 0

        For i = 0 To (BoardDim * BoardDim) - 1
            LocUsed(i) = False
        Next

        ' pick which locations to show
        For i = 0 To (BoardDim * BoardDim) - 1
            ' Locations are drawn again until an unused one appears, so every piece is placed
            ' exactly once.
            Do
                Loc = rnd.Next(0, (BoardDim * BoardDim))
            Loop While LocUsed(Loc)
            If Tiles(i) IsNot Nothing Then Tiles(i).Image.Dispose()
            Tiles(i) = New Tile(i, Loc, MyImage, TileWidth, TileHeight, BoardDim)
            LocUsed(Loc) = True
        Next

        ' Only half of all arrangements can be solved by sliding: those where the number of piece
        ' pairs out of order, the gap counted as the last piece, and the gap's row and column
        ' distance from the last cell are both even or both odd. Swapping two pieces that aren't
        ' the gap turns the other half into that half.
        Dim Parity, GapCell, j As Integer
        For i = 0 To (BoardDim * BoardDim) - 1
            For j = i + 1 To (BoardDim * BoardDim) - 1
                If Tiles(i).Position > Tiles(j).Position Then Parity += 1
            Next
            If Tiles(i).Position = (BoardDim * BoardDim) - 1 Then
                GapCell = i
                Parity += (BoardDim - 1 - Tiles(i).X) + (BoardDim - 1 - Tiles(i).Y)
            End If
        Next
        If Parity Mod 2 = 1 Then
            ' Cells 0 and 1, or 2 and 3 when the gap is in one of the first two.
            j = If(GapCell < 2, 2, 0)
            Dim SwapPosition As Integer = Tiles(j).Position
            Dim SwapImage As Bitmap = Tiles(j).Image
            Tiles(j).Position = Tiles(j + 1).Position
            Tiles(j).Image = Tiles(j + 1).Image
            Tiles(j + 1).Position = SwapPosition
            Tiles(j + 1).Image = SwapImage
        End If
        PictureBoxScrambled.Invalidate()

    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        Me.Close()

    End Sub

    Private Sub PictureBoxScrambled_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBoxScrambled.Paint
        Dim i As Integer

        For i = 0 To (BoardDim * BoardDim) - 1
            Tiles(i).Draw(e.Graphics, BoardDim)
        Next

    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        PictureBoxOriginal.Visible = True
        PictureBoxScrambled.Visible = False

    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        PictureBoxOriginal.Visible = False
        PictureBoxScrambled.Visible = True

    End Sub

    Private Sub PictureBoxScrambled_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBoxScrambled.MouseDown
        Dim TilePosX, TilePosY As Integer
        Dim t As Integer
        Dim objWinnerForm As frmWinner
        Dim Winner As Boolean

        ' Int floors the pixel coordinate to a cell column and row.
        TilePosX = CInt(Int(e.X / TileWidth))
        TilePosY = CInt(Int(e.Y / TileHeight))
        MoveTiles(TilePosX, TilePosY)

        PictureBoxScrambled.Invalidate()

        ' Solved only when every cell holds the piece numbered like the cell.
        Winner = True
        For t = 0 To (BoardDim * BoardDim) - 1
            If Tiles(t).Position <> t Then
                Winner = False
                Exit For
            End If
        Next

        ' display dialog box showing how many moves and time
        If Winner Then
            objWinnerForm = New frmWinner(DateDiff(DateInterval.Second, StartDate, Now), TotalMoves)
            objWinnerForm.ShowDialog()
            ' A solved game restarts at once with the same board size.
            InitGame()
        End If

    End Sub

    ''' <summary>
    ''' The gap is the cell holding the last piece. A click in the gap's row or column slides every
    ''' tile between them one cell toward the gap and counts as one move, however many tiles shift.
    ''' </summary>
    Private Sub MoveTiles(ByVal PosX As Integer, ByVal PosY As Integer)
        Dim i, TileNum, CurPosX, CurPosY As Integer

        'find what X & Y loc the empty tile is at
        For i = 0 To (BoardDim * BoardDim) - 1
            ' The last piece, BoardDim * BoardDim - 1, marks the empty cell.
            If Tiles(i).Position = ((BoardDim * BoardDim) - 1) Then
                TileNum = i
                Exit For
            End If
        Next

        ' if current tile the clicked tile is the same tile then exit
        If Tiles(TileNum).X = PosX And Tiles(TileNum).Y = PosY Then
            Exit Sub

        ElseIf Tiles(TileNum).X = PosX Then
            ' move the column of tiles up/down

            Dim k As Integer = Tiles(TileNum).Y
            TotalMoves += 1

            If Tiles(TileNum).Y > PosY Then
                ' Walking from the gap toward the click copies each source before it is
                ' overwritten.
                For i = k To PosY + 1 Step -1
                    CurPosY = i * BoardDim + PosX
                    Tiles(CurPosY).Position = Tiles(CurPosY - BoardDim).Position
                    Tiles(CurPosY).Image = Tiles(CurPosY - BoardDim).Image
                Next

                CurPosY = PosY * BoardDim + PosX
                ' Only Position is reset here. The stale Image in the new gap is never drawn.
                Tiles(CurPosY).Position = (BoardDim * BoardDim) - 1
            Else
                For i = k To PosY - 1
                    CurPosY = i * BoardDim + PosX
                    Tiles(CurPosY).Position = Tiles(CurPosY + BoardDim).Position
                    Tiles(CurPosY).Image = Tiles(CurPosY + BoardDim).Image
                Next

                CurPosY = PosY * BoardDim + PosX
                Tiles(CurPosY).Position = (BoardDim * BoardDim) - 1
            End If

        ElseIf Tiles(TileNum).Y = PosY Then
            ' move the row of tiles left/right

            Dim k As Integer = Tiles(TileNum).X
            TotalMoves += 1

            If Tiles(TileNum).X > PosX Then
                ' Same as the column case, one cell apart instead of BoardDim.
                For i = k To PosX + 1 Step -1
                    CurPosX = PosY * BoardDim + i
                    Tiles(CurPosX).Position = Tiles(CurPosX - 1).Position
                    Tiles(CurPosX).Image = Tiles(CurPosX - 1).Image
                Next

                CurPosX = PosY * BoardDim + PosX
                Tiles(CurPosX).Position = (BoardDim * BoardDim) - 1
            Else
                For i = k To PosX - 1
                    CurPosX = PosY * BoardDim + i
                    Tiles(CurPosX).Position = Tiles(CurPosX + 1).Position
                    Tiles(CurPosX).Image = Tiles(CurPosX + 1).Image
                Next

                CurPosX = PosY * BoardDim + PosX
                Tiles(CurPosX).Position = (BoardDim * BoardDim) - 1
            End If

        End If

    End Sub

    Private Sub MenuItem6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        BoardDim = 4
        InitGame()

    End Sub

    Private Sub MenuItem10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        BoardDim = 3
        InitGame()

    End Sub

    Private Sub MenuItem7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        BoardDim = 5
        InitGame()

    End Sub

    Private Sub MenuItem8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        BoardDim = 6
        InitGame()

    End Sub

    Private Sub MenuItem9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        BoardDim = 7
        InitGame()

    End Sub

    Private Sub MenuItem11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        Dim frmAbout1 As New frmAbout

        frmAbout1.ShowDialog()

    End Sub

End Class
End Namespace
