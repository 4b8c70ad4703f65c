/*
 * Shows every stage as a thumbnail cell in a six-column grid that scrolls with the mouse wheel,
 * and picks a stage on click. The constructor loads and shrinks each stage image once into
 * _thumbs, indexed like _ctx.Stages, and starts the menu music. Update and Draw both place cells
 * through GetCellPos with the shared _scrollY, so hit-testing matches what is on screen. Clicking
 * a cell stores its index in CurrentStageIndex and requests the puzzle scene, and the back button
 * requests the title scene.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Encryption;
using System;
using System.IO;

namespace SlidePuzzle.Scenes;

/// <summary>
/// ステージ選択シーン
/// </summary>
public class StageSelectScene : IScene, IDisposable
{
    private readonly GameContext _ctx;
    private SceneEnum? _nextScene;
    public SceneEnum? NextScene => _nextScene;

    // スクロール
    private int _scrollY;

    // サムネイル（テクスチャキャッシュ）
    private readonly Texture2D[] _thumbs;

    /// <summary>
    /// Slots left null for stages without a loaded thumbnail are skipped.
    /// </summary>
    public void Dispose() { foreach (var thumb in _thumbs) thumb?.Dispose(); }

    // ── レイアウト定数 ─────────────────────────────────
    private const int VW = 1280;    // 仮想画面幅
    private const int GridTop = 70;
    private const int Cols = 6;
    private const int Gap = 8;
    private const int CellW = 148;
    private const int ThumbH = 110;
    private const int LabelH = 24;
    /// <summary>
    /// Each cell is 138 pixels high: the thumbnail, a label strip and 4 pixels of spacing.
    /// </summary>
    private const int CellH = ThumbH + LabelH + 4;
    /// <summary>
    /// Six 148-pixel cells plus five 8-pixel gaps span 928 pixels, and (1280-928)/2 = 176 centres
    /// the grid.
    /// </summary>
    private const int MarginX = 176;
    /// <summary>
    /// The scroll range is built from this visible height, so the last row can be brought into
    /// view.
    /// </summary>
    private const int VisibleH = 630;

    // 戻るボタン
    private readonly Rectangle _backBtn = new(1130, 15, 120, 38);

    public StageSelectScene(GameContext ctx, GraphicsDevice gd)
    {
        _ctx = ctx;
        // There is one slot per stage, and a slot stays null when the stage has no image or
        // loading it fails.
        _thumbs = new Texture2D[ctx.Stages.Count];

        // サムネイル読み込み
        for (int i = 0; i < ctx.Stages.Count; i++)
        {
            try
            {
                var stage = ctx.Stages[i];
                if (string.IsNullOrEmpty(stage.PuzzleImagePath)) continue;
                var fullPath = ctx.GetAbsolutePath(stage.PuzzleImagePath);
                // The same extension rule applies as in the play scene: .dat files are decrypted,
                // and anything else is read as raw bytes.
                byte[] imgBytes = Path.GetExtension(fullPath).Equals(".dat", StringComparison.OrdinalIgnoreCase)
                    ? ImageEncryptor.Decrypt(fullPath)
                    : File.ReadAllBytes(fullPath);
                // サムネイルはアスペクト比を保って中央配置
                // Fitサイズでロード（歪み防止）
                _thumbs[i] = LoadThumb(gd, imgBytes, CellW, ThumbH);
            }
            catch { /* 無視 */ }
        }

        // An unset menu path passes an empty string to PlayBgm rather than calling StopBgm.
        string menuBgm = string.IsNullOrEmpty(ctx.GlobalSettings.MenuBgmPath) ? "" : ctx.GetAbsolutePath(ctx.GlobalSettings.MenuBgmPath);
        ctx.Audio.PlayBgm(menuBgm);
    }

    /// <summary>
    /// アスペクト比を維持してサムネイルを作成（歪み防止）
    /// </summary>
    private static Texture2D LoadThumb(GraphicsDevice gd, byte[] imgBytes, int maxW, int maxH)
    {
        using var src = System.Drawing.Image.FromStream(new MemoryStream(imgBytes));
        // Unlike LoadTextureFit, the scale here is not capped, so small images are enlarged as
        // well; a 1000x500 image becomes a thumbnail 148 wide and about 74 high.
        float scale = Math.Min((float)maxW / src.Width, (float)maxH / src.Height);
        int w = Math.Max(1, (int)(src.Width * scale));
        int h = Math.Max(1, (int)(src.Height * scale));

        using var resized = new System.Drawing.Bitmap(src, w, h);

        using var stream = new MemoryStream();
        resized.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
        stream.Position = 0;
        return Texture2D.FromStream(gd, stream);
    }

    // セルの矩形（スクロール考慮）
    private (int cx, int cy) GetCellPos(int i)
    {
        int col = i % Cols, row = i / Cols;
        int x = MarginX + col * (CellW + Gap); // 6列を中央配置
        int y = GridTop + row * (CellH + 8) - _scrollY;
        return (x, y);
    }

    public void Update(GameTime gt, MouseState mouse, MouseState prev, KeyboardState _, KeyboardState __)
    {
        // ---- スクロール ─────────────────────────
        int totalRows = (_ctx.Stages.Count + Cols - 1) / Cols;
        // Each row takes 146 pixels including its gap, and the scroll is zero when everything
        // fits; 30 stages make 5 rows, so the maximum scroll is 730-630 = 100.
        int maxScroll = Math.Max(0, totalRows * (CellH + 8) - VisibleH);
        int delta = mouse.ScrollWheelValue - prev.ScrollWheelValue;
        // The wheel delta is divided by 3, so a change of 120 scrolls 40 pixels, and wheeling up
        // lowers _scrollY to move the content down.
        _scrollY = Math.Clamp(_scrollY - delta / 3, 0, maxScroll);

        var mp = new Point(mouse.X, mouse.Y);
        bool clicked = mouse.LeftButton == ButtonState.Released && prev.LeftButton == ButtonState.Pressed;

        // 戻るボタンのクリック
        if (clicked)
        {

            if (_backBtn.Contains(mp))
            {
                // ホームへ戻る
                _nextScene = SceneEnum.Title;
                return;
            }
        }

        // 数字キー選択は廃止 — マウスクリックのみ

        if (!clicked) return;

        for (int i = 0; i < _ctx.Stages.Count; i++)
        {
            var (cx, cy) = GetCellPos(i);
            // This is the same visibility test Draw uses, so cells scrolled out of view cannot be
            // clicked.
            if (cy + CellH < GridTop || cy > 700) continue; // 画面外
            var cell = new Rectangle(cx, cy, CellW, CellH);
            if (cell.Contains(mp))
            {
                // The chosen index is written to the shared context, where PuzzlePlayScene reads
                // CurrentStageIndex to build its stage.
                _ctx.CurrentStageIndex = i;
                _nextScene = SceneEnum.PuzzlePlay;
                return;
            }
        }
    }

    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var mp = _ctx.VirtualMousePoint;

        // ヘッダー
        _ctx.DrawString(sb, Localizer.T("Stage Select"), new Vector2(20, 20), Color.White);
        UiHelper.DrawButton(sb, _ctx, _backBtn, Localizer.T("Back"), _backBtn.Contains(mp));

        if (_ctx.Stages.Count == 0)
        {
            _ctx.DrawString(sb, Localizer.T("No stages found."), new Vector2(20, 90), Color.Gray);
            return;
        }

        for (int i = 0; i < _ctx.Stages.Count; i++)
        {
            var (cx, cy) = GetCellPos(i);
            if (cy + CellH < GridTop || cy > 700) continue;

            var stage = _ctx.Stages[i];
            bool cleared = _ctx.IsStageCleared(stage.Id);
            var cell = new Rectangle(cx, cy, CellW, CellH);
            bool hover = cell.Contains(mp);

            // サムネイル
            var thumbRect = new Rectangle(cx, cy, CellW, ThumbH);
            sb.Draw(_ctx.Pixel, thumbRect, Color.Black);
            // A stage without a slot or a loaded thumbnail shows only the black box.
            var thumb = i < _thumbs.Length ? _thumbs[i] : null;
            if (thumb != null)
            {
                // The thumbnail is fitted and centred again at draw time inside the 148x110 box,
                // and the black fill shows around a picture of a different shape.
                float scale = Math.Min((float)CellW / thumb.Width, (float)ThumbH / thumb.Height);
                int tw = (int)(thumb.Width  * scale);
                int th = (int)(thumb.Height * scale);
                int tx = cx + (CellW  - tw) / 2;
                int ty = cy + (ThumbH - th) / 2;
                sb.Draw(thumb, new Rectangle(tx, ty, tw, th), Color.White);
            }

            // クリア済みオーバーレイ
            if (cleared)
            {
                // A translucent green tint over the thumbnail marks a cleared stage under its
                // label.
                sb.Draw(_ctx.Pixel, thumbRect, new Color(0, 180, 0, 50));
                // クリア済み文字もアウトライン付き
                string clearMark = Localizer.T("Cleared");
                var csz = _ctx.MeasureString(clearMark);
                float mx = cx + (CellW - csz.X) / 2f;
                float my = cy + (ThumbH - csz.Y) / 2f;
                UiHelper.DrawStringOutlined(sb, _ctx, clearMark, new Vector2(mx, my), Color.LightGreen, Color.Black);
            }

            // ラベル背景
            var labelRect = new Rectangle(cx, cy + ThumbH + 2, CellW, LabelH);
            sb.Draw(_ctx.Pixel, labelRect,
                hover ? new Color(60, 100, 60) : new Color(30, 50, 30));

            // 枠線
            Color borderColor = cleared ? Color.LightGreen : hover ? Color.White : Color.Gray;
            UiHelper.DrawBorder(sb, _ctx.Pixel, cell, borderColor);

            // ラベルテキスト（アウトライン付き）
            string label = $"{Localizer.T("Stage")} {stage.Level:D2}";
            var labelSz = _ctx.MeasureString(label);
            float lx = cx + (CellW - labelSz.X) / 2;
            float ly = cy + ThumbH + 2 + (LabelH - labelSz.Y) / 2;
            UiHelper.DrawStringOutlined(sb, _ctx, label, new Vector2(lx, ly),
                Color.White, Color.Black);
        }
    }
}
