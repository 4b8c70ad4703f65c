Imports System.Reflection
Imports SlidePuzzle
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Tests

''' <summary>
''' The puzzle form as Sub Main creates it, driven through its menu and its picture box's mouse
''' events. Modal dialogs are answered by a timer that runs inside their message loop.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test starts from a freshly
    ''' constructed puzzle form, which Dispose releases afterwards.
    ''' </summary>
    Private ReadOnly Form As New frmSlidePuzzle

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

    ''' <summary>
    ''' Reads a private instance field of the form by its exact name; a misspelt name makes GetField
    ''' return Nothing, and the test then fails with an exception instead of an assertion.
    ''' </summary>
    Private Function Field(Of T)(ByVal name As String) As T
        Return CType(GetType(frmSlidePuzzle).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    ''' <summary>
    ''' Entry i is the piece shown in cell i, counted row by row from the top-left. Only the first
    ''' BoardDim squared tiles belong to the current board.
    ''' </summary>
    Private Function Positions() As Integer()
        Dim dimension As Integer = Field(Of Integer)("BoardDim")
        Return Field(Of Tile())("Tiles").Take(dimension * dimension).Select(Function(t) t.Position).ToArray()
    End Function

    ''' <summary>
    ''' Overwrites the pieces cell by cell, so a test can set up a known board without clicking.
    ''' </summary>
    Private Sub SetPositions(ByVal positions As Integer())
        Dim tiles As Tile() = Field(Of Tile())("Tiles")
        For i As Integer = 0 To positions.Length - 1
            tiles(i).Position = positions(i)
        Next
    End Sub

    ''' <summary>
    ''' Adding 2 pixels puts the point just inside the cell's top-left corner, so it is never taken
    ''' for the neighbouring cell.
    ''' </summary>
    Private Sub ClickCell(ByVal column As Integer, ByVal row As Integer)
        Dim x As Integer = column * Field(Of Integer)("TileWidth") + 2
        Dim y As Integer = row * Field(Of Integer)("TileHeight") + 2
        ' OnMouseDown is protected on Control, so it is called through reflection; this raises the
        ' picture box's MouseDown handlers as a real click would.
        Dim onMouseDown As MethodInfo = GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        onMouseDown.Invoke(Form.Controls("PictureBoxScrambled"), New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>
    ''' Each index picks a child of the item before it; (0, 0, 1) is the second entry under the
    ''' first entry of the form's first menu.
    ''' </summary>
    Private Function MenuItem(ByVal ParamArray path As Integer()) As MenuItem
        Dim item As MenuItem = Form.Menu.MenuItems(path(0))
        For Each index As Integer In path.Skip(1)
            item = item.MenuItems(index)
        Next
        Return item
    End Function

    ''' <summary>Runs action while a timer answers the first open form of type T with answer.</summary>
    Private Shared Sub WithDialog(Of T As Form)(ByVal answer As Action(Of T), ByVal action As Action)
        ' ShowDialog blocks inside action and pumps its own message loop, and that loop delivers
        ' this timer's Tick, so the dialog can be answered while the call waits.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If dialog IsNot Nothing Then
                                       ' Stopping first keeps later ticks from answering the same
                                       ' dialog again while answer runs.
                                       timer.Stop()
                                       answer(dialog)
                                   End If
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
    End Sub

    <Fact>
    Public Sub ClickInTheGapsRowOrColumnSlidesTheTilesAsOneMove()
        ' 15 14 13 12 / 11 10 9 8 / ... with the gap (piece 15) in the top-left cell.
        SetPositions(Enumerable.Range(0, 16).Select(Function(i) 15 - i).ToArray())

        ' Cell (3, 0) shares the top row with the gap, so the three tiles between them slide left
        ' as one move and the gap piece ends up in cell 3.
        ClickCell(3, 0)
        Assert.Equal({14, 13, 12, 15}, Positions().Take(4))
        Assert.Equal(1, Field(Of Integer)("TotalMoves"))

        ' Cell 9 is in neither the gap's row nor its column, so both the board and the move count
        ' stay as they were.
        ClickCell(1, 2)
        Assert.Equal({14, 13, 12, 15}, Positions().Take(4))
        Assert.Equal(1, Field(Of Integer)("TotalMoves"))

        ' Cell 11 shares column 3 with the gap: pieces 8 and 4 move up from cells 7 and 11, and
        ' that counts as the second move.
        ClickCell(3, 2)
        Assert.Equal({8, 4, 15}, {Positions()(3), Positions()(7), Positions()(11)})
        Assert.Equal(2, Field(Of Integer)("TotalMoves"))
    End Sub

    <Fact>
    Public Sub SolvingTheBoardShowsTheWinnerAndStartsANewGame()
        ' Solved but for the last two cells: one click on the last cell wins.
        SetPositions({0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 15, 14})
        Dim moves As String = Nothing
        WithDialog(Of frmWinner)(Sub(winner)
                                     moves = winner.Controls("lblMoves").Text
                                     CType(winner.Controls("cmdOk"), Button).PerformClick()
                                 End Sub,
                                 Sub() ClickCell(3, 3))

        Assert.Equal("Number of moves: 1", moves)
        ' Sorting the positions checks that the new game is still a full permutation of all the
        ' pieces.
        Assert.Equal(0, Field(Of Integer)("TotalMoves"))
        Assert.Equal(Enumerable.Range(0, 16), Positions().OrderBy(Function(p) p))
    End Sub

    <Fact>
    Public Sub WinnerShowsMovesAndMinutes()
        ' 150 seconds is 2.5 minutes, which is shown with two decimals.
        Using winner As New frmWinner(150, 7)
            Assert.Equal("Number of moves: 7", winner.Controls("lblMoves").Text)
            Assert.Equal("Play Time: 2.50 minutes", winner.Controls("lblPlayTime").Text)
        End Using
    End Sub

    ''' <summary>
    ''' Sliding keeps the parity of the pieces out of order plus the gap's distance from the last
    ''' cell, which is even on the solved board.
    ''' </summary>
    Private Function Solvable() As Boolean
        Dim p As Integer() = Positions()
        Dim size As Integer = Field(Of Integer)("BoardDim")
        ' For example, the near-solved board {…, 13, 15, 14} has one piece out of order and its
        ' gap in cell 14, which is one column and zero rows from the last cell, so 1 + 1 + 0 = 2
        ' is even.
        Dim gap As Integer = Array.IndexOf(p, p.Length - 1)
        Dim outOfOrder As Integer = Enumerable.Range(0, p.Length).Sum(Function(i) p.Skip(i + 1).Count(Function(q) q < p(i)))
        Return (outOfOrder + (size - 1 - gap Mod size) + (size - 1 - gap \ size)) Mod 2 = 0
    End Function

    <Fact>
    Public Sub EachNewGameSizeGivesItsBoard()
        ' The rounds repeat every size, so more than one scramble of each is checked for
        ' solvability.
        For round As Integer = 1 To 4
            For size As Integer = 3 To 7
                ' The sizes 3 to 7 are the first five entries of the New Game submenu, in that
                ' order.
                MenuItem(0, 0, size - 3).PerformClick()
                Assert.Equal(size, Field(Of Integer)("BoardDim"))
                Assert.Equal(Enumerable.Range(0, size * size), Positions().OrderBy(Function(p) p))
                Assert.True(Solvable())
                Assert.Equal(New Size(size * Field(Of Integer)("TileWidth"), size * Field(Of Integer)("TileHeight")), Form.ClientSize)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ATallPictureIsShrunkAndNoPictureStillGivesABoard()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim tall As String = IO.Path.Combine(folder, "tall.jpg")
        ' puzzle.jpg is moved aside for the duration of the test. The finally block puts it back
        ' even if an assertion fails.
        IO.File.Move(IO.Path.Combine(folder, "puzzle.jpg"), IO.Path.Combine(folder, "puzzle.jpg.away"))
        Try
            Using picture As New Bitmap(400, 800)
                picture.Save(tall, Imaging.ImageFormat.Jpeg)
            End Using
            MenuItem(0, 0, 1).PerformClick()
            ' The 400 by 800 picture is scaled by 0.6 to 240 by 480, so its 1:2 shape is kept.
            Assert.Equal(New Size(240, 480), Form.ClientSize)

            IO.File.Delete(tall)
            Using started As New frmSlidePuzzle
                Assert.Equal(New Size(600, 480), started.ClientSize)
            End Using
        Finally
            ' File.Delete does nothing when the file is already gone, so this is safe after the
            ' deletion inside the try.
            IO.File.Delete(tall)
            IO.File.Move(IO.Path.Combine(folder, "puzzle.jpg.away"), IO.Path.Combine(folder, "puzzle.jpg"))
        End Try
    End Sub

    <Fact>
    Public Sub ShowOriginalAndShowScrambledSwapThePictures()
        MenuItem(0, 1).PerformClick()
        Assert.True(Form.Controls("PictureBoxOriginal").Visible)
        Assert.False(Form.Controls("PictureBoxScrambled").Visible)
        MenuItem(0, 2).PerformClick()
        Assert.False(Form.Controls("PictureBoxOriginal").Visible)
        Assert.True(Form.Controls("PictureBoxScrambled").Visible)
    End Sub

    <Fact>
    Public Sub AboutOpensAndOkClosesIt()
        Dim opened As Boolean = False
        WithDialog(Of frmAbout)(Sub(about)
                                    opened = True
                                    CType(about.Controls("cmdOk"), Button).PerformClick()
                                End Sub,
                                Sub() MenuItem(1).PerformClick())

        Assert.True(opened)
        ' OK must close the dialog rather than only hide it, so no About form is left open.
        Assert.Empty(Application.OpenForms.OfType(Of frmAbout)())
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        MenuItem(0, 3).PerformClick()
        ' Exit disposes the form. The later Dispose call from the test class has no further
        ' effect.
        Assert.True(Form.IsDisposed)
    End Sub
End Class
End Namespace
