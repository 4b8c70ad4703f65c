/*
 * Runs one stage of a sliding-tile puzzle. It builds a solved board from the current stage's grid,
 * shuffles it with legal slides, and lays out the board and the side-panel buttons on the virtual
 * screen. Each Update reads button releases and key presses, advances the clock and the slide
 * animation, applies at most one move, then checks the limits and whether the board is solved,
 * reporting the next scene through NextScene. Draw paints tiles cut from the puzzle image, or
 * numbered coloured blocks when no image loaded, and draws the moving tile separately at an eased
 * position. The board array, the blank's position and the layout fields are shared by every
 * method, so ComputeLayout has to run before anything is drawn or hit-tested.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Encryption;
using System;

namespace SlidePuzzle.Scenes;

public class PuzzlePlayScene : IScene, IDisposable
{
    private readonly GameContext _ctx;
    private readonly GraphicsDevice _gd;
    /// <summary>
    /// Stays set until ClearNextScene resets it, so a requested scene change is not lost between
    /// frames.
    /// </summary>
    private SceneEnum? _nextScene;
    public SceneEnum? NextScene => _nextScene;
    public void ClearNextScene() => _nextScene = null;

    // パズル状態
    private int[,] _board;
    private int _rows, _cols;
    /// <summary>
    /// The blank's coordinates are tracked here so moves need no search of the board, and every
    /// swap must update them together with _board.
    /// </summary>
    private int _emptyRow, _emptyCol;
    /// <summary>
    /// The highest tile id, rows*cols-1, stands for the blank; a 3x4 grid uses ids 0 to 11, and 11
    /// starts in the bottom-right cell.
    /// </summary>
    private int _emptyVal;

    // パズル画像テクスチャ
    private Texture2D _puzzleTexture;
    /// <summary>
    /// These are source-tile sizes in texture pixels, which can differ from the drawn tile size
    /// because the texture may be shrunk to fit the board.
    /// </summary>
    private int _srcTileW, _srcTileH;

    public void Dispose() => _puzzleTexture?.Dispose();

    // 右パネル専用X座標
    private const int PanelX = 980;
    private const int InfoX = 996;
    private const int Margin = 20;

    // ボード実描画寸法（インスタンス変数）
    private int _boardLeft, _boardTop;
    /// <summary>
    /// ComputeLayout sets these; the board is a whole number of tiles, so integer-division
    /// leftovers are trimmed from the board size.
    /// </summary>
    private int _drawTileW, _drawTileH;
    private int _drawBoardW, _drawBoardH;

    // 統計
    private int _moves;
    /// <summary>
    /// Seconds of play; Update adds to it only while the scene is neither paused nor solved.
    /// </summary>
    private double _elapsed;
    private bool _paused;
    private bool _solved;

    // 時間制限
    private int _timeLimitSeconds;
    /// <summary>
    /// A time limit or move limit of zero or less is disabled, because both checks test for a value
    /// above zero.
    /// </summary>
    private int _maxMoves;

    // 移動アニメーション
    private bool _animating;
    /// <summary>
    /// Draw skips this id in its grid pass and paints it on its own at the interpolated position.
    /// </summary>
    private int _animTileVal;
    private Vector2 _animFrom;
    private Vector2 _animTo;
    /// <summary>
    /// Runs from 0 to 1 and grows by frame time divided by AnimDuration, so a slide lasts 0.1 s
    /// whatever the frame rate.
    /// </summary>
    private float _animProgress;
    private const float AnimDuration = 0.1f;

    // ボタン領域
    private Rectangle _backBtn;
    private Rectangle _pauseBtn;
    private Rectangle _pauseOptionsBtn;

    public PuzzlePlayScene(GameContext ctx, GraphicsDevice gd)
    {
        _ctx = ctx;
        _gd = gd;
        InitStage();
    }

    private void InitStage()
    {
        // With no stages it only requests stage select and returns before any board or layout is
        // built.
        if (_ctx.Stages.Count == 0) { _nextScene = SceneEnum.StageSelect; return; }

        var stage = _ctx.Stages[_ctx.CurrentStageIndex];
        _rows = stage.Grid.Rows; _cols = stage.Grid.Columns;
        _emptyVal = _rows * _cols - 1;
        _timeLimitSeconds = stage.ClearConditions.TimeLimitSeconds;
        _maxMoves = stage.ClearConditions.MaxMoves;

        // 解答状態から開始
        _board = new int[_rows, _cols];
        for (int r = 0; r < _rows; r++)
            for (int c = 0; c < _cols; c++)
                _board[r, c] = r * _cols + c;

        // The blank starts bottom-right because that cell holds the highest id on the solved
        // board.
        _emptyRow = _rows - 1; _emptyCol = _cols - 1;
        Shuffle();

        _moves = 0; _elapsed = 0;
        _paused = false; _solved = false;

        // ボード座標計算（クラス変数に格納）
        ComputeLayout(_cols, _rows);

        // LoadPuzzleTexture recomputes the layout from the image's real size; the grid-based
        // layout computed just above remains when there is no image or loading fails, and it gives
        // roughly square tiles.
        LoadPuzzleTexture(stage.PuzzleImagePath);

        // An empty BgmPath stops the track that is already playing instead of leaving it running.
        var bgmPath = string.IsNullOrEmpty(stage.BgmPath) ? "" : _ctx.GetAbsolutePath(stage.BgmPath);
        if (!string.IsNullOrEmpty(bgmPath)) _ctx.Audio.PlayBgm(bgmPath);
        else _ctx.Audio.StopBgm();
    }

    private void LoadPuzzleTexture(string relativePath)
    {
        // With no image path _puzzleTexture stays null, and DrawTile falls back to numbered
        // blocks.
        if (string.IsNullOrEmpty(relativePath)) return;
        // Any failure in reading, decoding or resizing is swallowed and leaves _puzzleTexture
        // null, which gives the same fallback.
        try
        {
            var fullPath = _ctx.GetAbsolutePath(relativePath);
            // A .dat file goes through ImageEncryptor.Decrypt and any other extension is read as
            // raw bytes; both branches must yield encoded image bytes that System.Drawing and
            // Texture2D can parse.
            byte[] imgBytes = Path.GetExtension(fullPath).Equals(".dat",
                StringComparison.OrdinalIgnoreCase)
                ? ImageEncryptor.Decrypt(fullPath)
                : File.ReadAllBytes(fullPath);

            // 実際の画像サイズを取得してからレイアウト計算する
            using (var imgCheck = System.Drawing.Image.FromStream(new MemoryStream(imgBytes)))
            {
                // The layout comes from the image's real pixel size, so the board keeps the
                // picture's aspect ratio.
                ComputeLayout(imgCheck.Width, imgCheck.Height);
            }

            // テクスチャ: ボード寸法に合わせて事前リサイズ
            _puzzleTexture = LoadTextureFit(_gd, imgBytes, _drawBoardW, _drawBoardH);

            // 切り出し元タイルサイズ（_puzzleTexture のサイズは実サイズと異なる場合がある）
            _srcTileW = _puzzleTexture.Width  / _cols;
            // Integer division leaves spare edge pixels that are never sampled; a 1920x1080 image
            // fitted to 940x528 becomes 938x528, and with 4 columns that gives 234-pixel source
            // tiles with 2 pixels spare.
            _srcTileH = _puzzleTexture.Height / _rows;
        }
        catch { _puzzleTexture = null; }
    }

    /// <summary>
    /// Fits the given aspect into a 940x680 box, then sizes the tiles by integer division and
    /// centres the board in the box. A 1600x900 image has aspect 1.78, which exceeds the box's
    /// 1.38, so the width binds: the board is 940x528, a 4x4 grid has 235x132 tiles, and the
    /// board's top-left sits at 20,96.
    /// </summary>
    private void ComputeLayout(int imgW, int imgH)
    {
        const int MaxBW = 940, MaxBH = 680;
        float aspect = (float)imgW / imgH;
        int boardW, boardH;
        // Comparing the box's aspect with the image's decides which side is bound; the Math.Max
        // guards keep a very thin image at least one pixel wide or high.
        if ((float)MaxBW / MaxBH >= aspect) { boardH = MaxBH; boardW = Math.Max(1, (int)(MaxBH * aspect)); }
        else { boardW = MaxBW; boardH = Math.Max(1, (int)(MaxBW / aspect)); }

        _drawTileW = Math.Max(1, boardW / _cols);
        _drawTileH = Math.Max(1, boardH  / _rows);
        _drawBoardW = _drawTileW * _cols;
        _drawBoardH = _drawTileH  * _rows;
        _boardLeft  = Margin + (MaxBW - _drawBoardW) / 2;
        _boardTop   = Margin + (MaxBH - _drawBoardH) / 2;

        // 右パネル専用レイアウト（PanelX基準）
        const int PanelWidth = 260;
        const int BtnGap = 50;
        // The buttons ignore the image size, so recomputing the layout leaves them in the same
        // place; pause sits 50 pixels above back, and the options button sits mid-screen for the
        // pause overlay.
        _backBtn  = new Rectangle(PanelX + 20, 630, PanelWidth, 40);
        _pauseBtn = new Rectangle(PanelX + 20, 630 - BtnGap, PanelWidth, 40);
        _pauseOptionsBtn = new Rectangle(540, 350, 200, 44);
    }

    /// <summary>
    /// 指定サイズに収まるよう縮小してテクスチャを作成
    /// </summary>
    private static Texture2D LoadTextureFit(GraphicsDevice gd, byte[] imgBytes, int maxW, int maxH)
    {
        using var src = System.Drawing.Image.FromStream(new MemoryStream(imgBytes));
        // The scale is capped at 1, so an image that already fits is never enlarged and its
        // original bytes pass through unchanged.
        float scale = Math.Min(1f, Math.Min((float)maxW / src.Width, (float)maxH / src.Height));
        if (scale >= 1f)
            return Texture2D.FromStream(gd, new MemoryStream(imgBytes));
        int w = Math.Max(1, (int)(src.Width  * scale));
        int h = Math.Max(1, (int)(src.Height * scale));
        // The resampled bitmap is re-encoded to PNG in memory so that Texture2D.FromStream can
        // read it.
        using var resized = new System.Drawing.Bitmap(src, w, h);
        using var stream = new MemoryStream();
        resized.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
        stream.Position = 0;
        return Texture2D.FromStream(gd, stream);
    }

    /// <summary>
    /// Random legal slides only ever produce positions that can be reached from the solved board,
    /// so the puzzle is always solvable. Moves that would leave the board are skipped and still
    /// count toward the 1000 tries. A shuffle that ends on the solved board is run again, so play
    /// never starts solved; a board of one cell or none is always solved and is left as it is.
    /// </summary>
    private void Shuffle()
    {
        // 解答可能な状態を保証するために 1000 回ランダムスライド
        var rng = new Random();
        // Paired by index, these offsets move the blank up, down, left or right.
        int[] dr = { -1, 1, 0, 0 };
        int[] dc = { 0, 0, -1, 1 };
        for (int i = 0; i < 1000; i++)
        {
            int dir = rng.Next(4);
            int nr = _emptyRow + dr[dir], nc = _emptyCol + dc[dir];
            if (nr < 0 || nr >= _rows || nc < 0 || nc >= _cols) continue;
            (_board[_emptyRow, _emptyCol], _board[nr, nc]) = (_board[nr, nc], _board[_emptyRow, _emptyCol]);
            _emptyRow = nr; _emptyCol = nc;
        }
        if (_emptyVal > 0 && IsSolved()) Shuffle();
    }

    /// <summary>
    /// The blank's id is checked too, so the board counts as solved only with the blank back in the
    /// bottom-right cell.
    /// </summary>
    private bool IsSolved()
    {
        for (int r = 0; r < _rows; r++)
            for (int c = 0; c < _cols; c++)
                if (_board[r, c] != r * _cols + c) return false;
        return true;
    }

    /// <summary>
    /// The music pauses and resumes with the game, so sound and clock stop together.
    /// </summary>
    private void TogglePause()
    {
        _paused = !_paused;
        if (_paused) _ctx.Audio.PauseBgm(); else _ctx.Audio.ResumeBgm();
    }

    /// <summary>
    /// Only a cell orthogonally next to the blank, at Manhattan distance 1, can move; with the
    /// blank at (2,3), a tile at (2,2) slides right. The board swap happens at once, and the
    /// animation is only visual.
    /// </summary>
    private void TryMove(int row, int col)
    {
        // Rejecting moves while a slide animates also means only the first of several arrow keys
        // or a click in one frame takes effect.
        if (_animating) return;
        if (row < 0 || row >= _rows || col < 0 || col >= _cols) return;
        if (Math.Abs(row - _emptyRow) + Math.Abs(col - _emptyCol) != 1) return;
        _animTileVal = _board[row, col];
        // Both screen positions are captured before the blank's coordinates change, because
        // _animTo must use the blank's old cell.
        _animFrom = new Vector2(_boardLeft + col * _drawTileW, _boardTop + row * _drawTileH);
        _animTo   = new Vector2(_boardLeft + _emptyCol * _drawTileW, _boardTop + _emptyRow * _drawTileH);
        _animating = true;
        _animProgress = 0f;
        (_board[_emptyRow, _emptyCol], _board[row, col]) = (_board[row, col], _board[_emptyRow, _emptyCol]);
        _emptyRow = row; _emptyCol = col;
        _moves++;
        _ctx.Audio.PlaySlide();
    }

    /// <summary>
    /// Back and pause are handled even while paused or solved, and the options button works only
    /// while paused. After that the clock runs, a running animation consumes the whole frame, and
    /// only then are moves, limits and the solved state processed.
    /// </summary>
    public void Update(GameTime gt, MouseState mouse, MouseState prev, KeyboardState kb, KeyboardState prevKb)
    {
        var mp   = new Point(mouse.X, mouse.Y);
        // A click counts on button release after a press, so it fires once per press.
        bool clicked = mouse.LeftButton == ButtonState.Released && prev.LeftButton == ButtonState.Pressed;

        if (clicked && _backBtn.Contains(mp)) { _nextScene = SceneEnum.StageSelect; return; }
        if (clicked && _pauseBtn.Contains(mp)) { TogglePause(); }
        // P toggles only on the frame the key goes down, so holding it does not flicker the pause.
        if (kb.IsKeyDown(Keys.P) && !prevKb.IsKeyDown(Keys.P)) TogglePause();

        if (_paused && clicked && _pauseOptionsBtn.Contains(mp)) { _nextScene = SceneEnum.Options; return; }
        // Pausing freezes the timer; once solved, Update does nothing further here while the Clear
        // scene is pending.
        if (_paused || _solved) return;

        _elapsed += gt.ElapsedGameTime.TotalSeconds;
        // Running out of time sends the player back to stage select without marking the stage
        // cleared.
        if (_timeLimitSeconds > 0 && _elapsed >= _timeLimitSeconds)
        { _nextScene = SceneEnum.StageSelect; return; }

        // 移動アニメーション進行
        if (_animating)
        {
            // The frame that finishes the animation also skips input, so the next move can start
            // one frame later.
            _animProgress += (float)gt.ElapsedGameTime.TotalSeconds / AnimDuration;
            if (_animProgress >= 1f) { _animProgress = 1f; _animating = false; }
            return; // アニメーション中は入力無効
        }

        // キーボード: 矢印キー
        if (kb.IsKeyDown(Keys.Up)    && !prevKb.IsKeyDown(Keys.Up))    TryMove(_emptyRow - 1, _emptyCol);
        if (kb.IsKeyDown(Keys.Down)  && !prevKb.IsKeyDown(Keys.Down))  TryMove(_emptyRow + 1, _emptyCol);
        if (kb.IsKeyDown(Keys.Left)  && !prevKb.IsKeyDown(Keys.Left))  TryMove(_emptyRow, _emptyCol - 1);
        if (kb.IsKeyDown(Keys.Right) && !prevKb.IsKeyDown(Keys.Right)) TryMove(_emptyRow, _emptyCol + 1);

        // マウス: タイルクリック → 当該タイルを空きマスへ移動
        if (clicked && mp.X >= _boardLeft && mp.Y >= _boardTop)
        {
            // The >= checks above matter because C# integer division truncates toward zero, so a
            // click 5 pixels left of the board would otherwise map to column 0. A click past the
            // right or bottom edge gives an index that the range test below rejects.
            int col = (mp.X - _boardLeft) / _drawTileW;
            int row = (mp.Y - _boardTop) / _drawTileH;

            if (row >= 0 && row < _rows && col >= 0 && col < _cols)
                TryMove(row, col);
        }

        // Reaching the move limit fails the stage unless that last allowed move solved the board.
        if (_maxMoves > 0 && _moves >= _maxMoves && !IsSolved()) { _nextScene = SceneEnum.StageSelect; return; }
        if (!IsSolved()) return;

        // Setting _solved first makes later Updates return early, so the clock stops and the clear
        // is not recorded twice.
        _solved = true;
        _ctx.Audio.PlayClear();
        // The stage is marked cleared and progress saved before the Clear scene is requested.
        _ctx.MarkStageCleared(_ctx.Stages[_ctx.CurrentStageIndex].Id);
        _ctx.Save();
        _nextScene = SceneEnum.Clear;
    }

    /// <summary>
    /// The grid pass draws every settled tile. After the swap, the moving tile's id already sits in
    /// its destination cell, so it is skipped there and drawn last at its eased position on top of
    /// the others.
    /// </summary>
    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var mp = _ctx.VirtualMousePoint;

        // ボード枠
        sb.Draw(_ctx.Pixel, new Rectangle(_boardLeft - 2, _boardTop - 2, _drawBoardW + 4, _drawBoardH + 4), Color.DarkGray);
        for (int r = 0; r < _rows; r++)
        {
            for (int c = 0; c < _cols; c++)
            {
                int val = _board[r, c];
                int dx = _boardLeft + c * _drawTileW;
                int dy = _boardTop + r * _drawTileH;
                var dst = new Rectangle(dx, dy, _drawTileW, _drawTileH);

                // The blank is filled with a dark colour rather than left empty, so the board
                // frame does not show through it.
                if (val == _emptyVal) { sb.Draw(_ctx.Pixel, dst, new Color(30, 30, 30)); continue; }
                // アニメーション中のタイルは後でアニメ描画に任せる
                if (_animating && val == _animTileVal) continue;

                DrawTile(sb, val, dst, dx, dy);
            }
        }
        // アニメーション中のタイルを補間座標で描画
        if (_animating)
        {
            float t = EaseOut(_animProgress);
            int ax = (int)(_animFrom.X + (_animTo.X - _animFrom.X) * t);
            int ay = (int)(_animFrom.Y + (_animTo.Y - _animFrom.Y) * t);
            var adst = new Rectangle(ax, ay, _drawTileW, _drawTileH);
            DrawTile(sb, _animTileVal, adst, ax, ay);
        }

        // 右パネル: 境界線 + ステージ情報
        sb.Draw(_ctx.Pixel, new Rectangle(978, 0, 2, GameConstants.VirtualHeight), new Color(60, 60, 80));

        var stage = _ctx.Stages[_ctx.CurrentStageIndex];
        _ctx.DrawString(sb, $"{Localizer.T("Stage")} {stage.Level}", new Vector2(InfoX, 60), Color.White);
        _ctx.DrawString(sb, $"{Localizer.T("Moves:")} {_moves}", new Vector2(InfoX, 120), Color.White);
        _ctx.DrawString(sb, Localizer.T("Time:") + " " + FormatTime(_elapsed), new Vector2(InfoX, 170), Color.White);

        if (_timeLimitSeconds > 0)
        {
            // Remaining time can fall below zero for a frame, and FormatTime clamps it to 0:00;
            // under 30 seconds it turns red.
            double remaining = _timeLimitSeconds - _elapsed;
            _ctx.DrawString(sb, Localizer.T("Left:") + " " + FormatTime(remaining), new Vector2(InfoX, 220),
                remaining < 30 ? Color.Red : Color.Yellow);
        }
        if (_maxMoves > 0)
            _ctx.DrawString(sb, $"{Localizer.T("Max:")} {_maxMoves}", new Vector2(InfoX, 270), Color.Yellow);

        // ボタン
        UiHelper.DrawButton(sb, _ctx, _pauseBtn, _paused ? Localizer.T("Resume") : Localizer.T("Pause"), _pauseBtn.Contains(mp));
        UiHelper.DrawButton(sb, _ctx, _backBtn,  Localizer.T("Stage Select"), _backBtn.Contains(mp));

        // ポーズオーバーレイ
        if (_paused)
        {
            // The translucent overlay covers the board and panel alike, and the options button is
            // drawn over it.
            sb.Draw(_ctx.Pixel, new Rectangle(0, 0, GameConstants.VirtualWidth, GameConstants.VirtualHeight), new Color(0, 0, 0, 160));
            var sz = _ctx.MeasureString(Localizer.T("PAUSED"));
            _ctx.DrawString(sb, Localizer.T("PAUSED"), new Vector2(GameConstants.VirtualWidth / 2 - sz.X / 2, 280), Color.White);
            UiHelper.DrawButton(sb, _ctx, _pauseOptionsBtn, Localizer.T("Options"), _pauseOptionsBtn.Contains(mp));
        }
    }

    // ---- ヘルパー ──────────────────────────────────────
    private void DrawTile(SpriteBatch sb, int val, Rectangle dst, int dstX, int dstY)
    {
        if (_puzzleTexture != null)
        {
            // An id maps back to its source cell by / and %; with 4 columns, id 6 comes from row
            // 1, column 2 of the texture.
            int tileRow = val / _cols, tileCol = val % _cols;
            var src = new Rectangle(tileCol * _srcTileW, tileRow * _srcTileH, _srcTileW, _srcTileH);
            sb.Draw(_puzzleTexture, dst, src, Color.White);
        }
        else
        {
            // The fallback colour is derived from the id so neighbouring tiles differ, and the
            // label is 1-based, so id 0 shows "1".
            sb.Draw(_ctx.Pixel, dst, new Color(60 + val * 12 % 100, 80 + val * 7 % 80, 120));
            string num = (val + 1).ToString();
            var sz = _ctx.MeasureString(num);
            _ctx.DrawString(sb, num, new Vector2(dstX + (_drawTileW - sz.X) / 2, dstY + (_drawTileH - sz.Y) / 2), Color.White);
        }
        // 枠線
        sb.Draw(_ctx.Pixel, new Rectangle(dstX, dstY, _drawTileW, 1), Color.Black);
        // Only the top and left edges are drawn, and the neighbouring tiles' edges complete the
        // grid lines between them.
        sb.Draw(_ctx.Pixel, new Rectangle(dstX, dstY, 1, _drawTileH), Color.Black);
    }

    /// <summary>
    /// The curve is 1-(1-t)², which moves fast at first and then slows; at t = 0.5 the tile is 75%
    /// of the way there.
    /// </summary>
    private static float EaseOut(float t) => 1f - (1f - t) * (1f - t);

    private static string FormatTime(double seconds)
    {
        // Truncates to whole seconds and clamps negatives to zero, then formats as m:ss, so 125.7
        // becomes "2:05".
        int s = (int)Math.Max(0, seconds);
        return $"{s / 60}:{s % 60:D2}";
    }
}
