Namespace SlidePuzzle
Public Class frmWinner

    Public Sub New(ByVal Secondes As Long, ByVal Moves As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        lblMoves.Text = "Number of moves: " & Moves
        ' / divides as floating point and Fixed keeps two decimals, so 150 seconds shows 2.50.
        lblPlayTime.Text = "Play Time: " & Format(Secondes / 60, "Fixed") & " minutes"
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.Close()
    End Sub
End Class
End Namespace
