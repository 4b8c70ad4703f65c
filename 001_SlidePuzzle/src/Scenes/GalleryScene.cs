/*
 * Lists reward images for cleared stages, or for every stage when the gallery is unlocked, as a
 * scrollable five-column grid with a single-image detail view. The constructor builds the entry
 * list and a thumbnail array with matching indices, so thumbnail i belongs to entry i. Update and
 * Draw both place cells through GetCellPos with the same scroll offset and visibility band, so
 * what is clicked matches what is drawn. Clicking a cell calls OpenDetail, which switches the mode
 * and loads one larger texture at a time, disposing the previous one. Arrow keys or buttons step
 * through entries in list order, and Back leaves for the title from the grid or returns to the
 * grid from detail.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;

namespace SlidePuzzle.Scenes;

/// <summary>報酬ギャラリー画面（グリッド表示 + 拡大表示）</summary>
public class GalleryScene : IScene, IDisposable
{
    private readonly GameContext _ctx;
    private readonly GraphicsDevice _gd;
    private SceneEnum? _nextScene;

    /// <summary>
    /// Grid shows the thumbnails; Detail shows one entry, selected by _currentIndex.
    /// </summary>
    private enum ViewMode { Grid, Detail }
    private ViewMode _mode = ViewMode.Grid;

    // 報酬画像一覧（クリア済みステージのみ）
    private readonly List<StageData> _entries;
    /// <summary>
    /// Index-aligned with _entries. A slot stays null when the stage has no reward path, the file
    /// is missing or loading fails.
    /// </summary>
    private readonly Texture2D?[] _thumbs;

    // 拡大表示（左右キーで移動）
    private int _currentIndex = 0;
    /// <summary>
    /// Owned by this scene and replaced on each OpenDetail call, so only one detail image is held
    /// at a time.
    /// </summary>
    private Texture2D? _detailTexture;

    // スクロール（グリッド表示時）
    private int _scrollY = 0;

    private const int VW       = 1280, VH = 720;
    private const int GridTop  = 70;
    private const int Cols     = 5;
    private const int Gap      = 8;
    private const int CellW    = 148;
    private const int ThumbH   = 110;
    private const int LabelH   = 24;
    private const int CellH    = ThumbH + LabelH + 4; // 138
    private const int MarginX  = (VW - (Cols * CellW + (Cols - 1) * Gap)) / 2; // = 254
    /// <summary>
    /// Height of the band below GridTop where cells are drawn and clickable, that is from y 70 to
    /// 600.
    /// </summary>
    private const int VisibleH = 530;

    private readonly Rectangle _backToTitleBtn = new(VW - 150, 15, 120, 38);
    private readonly Rectangle _backToGridBtn  = new(VW / 2 - 80, VH - 70, 160, 44);
    private readonly Rectangle _prevBtn        = new(20, VH / 2 - 30, 60, 60);
    private readonly Rectangle _nextBtn        = new(VW - 80, VH / 2 - 30, 60, 60);

    public SceneEnum? NextScene => _nextScene;

    public void Dispose()
    {
        // The thumbnails and the current detail image are the textures this scene creates and must
        // release.
        foreach (var thumb in _thumbs) thumb?.Dispose();
        _detailTexture?.Dispose();
    }

    public GalleryScene(GameContext ctx, GraphicsDevice gd)
    {
        _ctx = ctx; _gd = gd;

        // クリア済みステージのみ報酬画像を列挙
        _entries = ctx.Stages
            .Where(s => ctx.GalleryUnlocked || ctx.IsStageCleared(s.Id))
            .ToList();

        // サムネイルを事前ロード
        _thumbs = new Texture2D?[_entries.Count];
        // Failures are swallowed per entry, so one bad image leaves only its own slot empty
        // without stopping the rest.
        for (int i = 0; i < _entries.Count; i++)
        {
            try
            {
                var stage = _entries[i];
                if (string.IsNullOrEmpty(stage.RewardImagePath)) continue;
                var path = ctx.GetAbsolutePath(stage.RewardImagePath);
                if (!File.Exists(path)) continue;
                byte[] bytes = Path.GetExtension(path).Equals(".dat", StringComparison.OrdinalIgnoreCase)
                    ? ImageEncryptor.Decrypt(path)
                    : File.ReadAllBytes(path);
                // Thumbnails are prepared once here rather than on each frame.
                _thumbs[i] = LoadThumb(gd, bytes, CellW, ThumbH);
            }
            catch { }
        }
    }

    /// <summary>
    /// 詳細画面用: 元サイズのまま GraphicsDevice 解像度（1280x720）に収まる最大サイズで
    /// アスペクト比を保ってリサイズした Texture2D を生成する（拡大はしない）。
    /// </summary>
    private static Texture2D LoadDetail(GraphicsDevice gd, byte[] imgBytes)
    {
        using var image = System.Drawing.Image.FromStream(new MemoryStream(imgBytes));
        // Fits within 1280x720: a 1920x1080 image gets about 0.667 on both axes and becomes
        // 1280x720, while images already within the view are uploaded from the original bytes.
        float fitScale = Math.Min((float)VW / image.Width, (float)VH / image.Height);
        // 拡大はしない（元サイズが小さい場合はそのまま表示）
        fitScale = Math.Min(fitScale, 1.0f);
        if (fitScale >= 1.0f) return Texture2D.FromStream(gd, new MemoryStream(imgBytes));
        // Max(1, …) keeps each side at least one pixel after scaling.
        int dw = Math.Max(1, (int)(image.Width  * fitScale));
        int dh = Math.Max(1, (int)(image.Height * fitScale));
        using var resized = new System.Drawing.Bitmap(image, dw, dh);
        using var ms = new MemoryStream();
        resized.Save(ms, ImageFormat.Png);
        ms.Position = 0;
        return Texture2D.FromStream(gd, ms);
    }

    private static Texture2D LoadThumb(GraphicsDevice gd, byte[] imgBytes, int maxW, int maxH)
    {
        using var image = System.Drawing.Image.FromStream(new MemoryStream(imgBytes));
        // Unlike the other loaders, this scale is not capped at 1, so small images are enlarged:
        // 74x55 gets 2.0 and becomes 148x110.
        float scale = Math.Min((float)maxW / image.Width, (float)maxH / image.Height);
        // Max(1, …) keeps a side from rounding to zero; a 10000x10 image scales by 0.0148, and its
        // height would otherwise be 0.
        int dw = Math.Max(1, (int)(image.Width  * scale));
        int dh = Math.Max(1, (int)(image.Height * scale));
        using var resized = new System.Drawing.Bitmap(image, dw, dh);
        using var ms = new MemoryStream();
        resized.Save(ms, ImageFormat.Png);
        // The stream was rewound so FromStream reads the PNG from the start.
        ms.Position = 0;
        return Texture2D.FromStream(gd, ms);
    }

    /// <summary>グリッド上でのセル位置を求める（スクロール込み）</summary>
    private (int x, int y) GetCellPos(int i)
    {
        // Cells fill rows left to right. Index 7 is column 2, row 1, giving x = 254 + 2*156 = 566
        // and y = 70 + 146 - _scrollY.
        int col = i % Cols;
        int row = i / Cols;
        int x = MarginX + col * (CellW + Gap);
        // Subtracting _scrollY moves every row up as the view scrolls, so cells scrolled past the
        // top get y values above GridTop.
        int y = GridTop + row * (CellH + Gap) - _scrollY;
        return (x, y);
    }

    private void OpenDetail(int index)
    {
        _currentIndex = index;
        // 古いテクスチャを破棄
        _detailTexture?.Dispose();
        // Cleared before loading so a failed load cannot leave the previous stage's image showing.
        _detailTexture = null;
        // The mode switches before loading, so a missing or broken image still opens the page with
        // its name and page number but no picture.
        _mode = ViewMode.Detail;

        try
        {
            var stage = _entries[_currentIndex];
            if (string.IsNullOrEmpty(stage.RewardImagePath)) return;
            var path = _ctx.GetAbsolutePath(stage.RewardImagePath);
            if (!File.Exists(path)) return;
            byte[] bytes = Path.GetExtension(path).Equals(".dat", StringComparison.OrdinalIgnoreCase)
                ? ImageEncryptor.Decrypt(path)
                : File.ReadAllBytes(path);
            // GraphicsDevice 解像度に収まるよう縮小して生成
            _detailTexture = LoadDetail(_gd, bytes);
        }
        catch { }
    }

    public void Update(GameTime gameTime, MouseState mouse, MouseState prev,
                       KeyboardState kb, KeyboardState prevKb)
    {
        bool clicked = mouse.LeftButton == ButtonState.Released &&
                       prev.LeftButton  == ButtonState.Pressed;
        var pt = new Point(mouse.X, mouse.Y);

        if (_mode == ViewMode.Grid)
        {
            // グリッド表示
            if (clicked && _backToTitleBtn.Contains(pt))
            {
                _nextScene = SceneEnum.Title;
                return;
            }

            // スクロール
            int totalRows = (_entries.Count + Cols - 1) / Cols;
            // Scrolling is allowed only as far as the rows exceed the visible height. 20 entries
            // are 4 rows of 146 pixels, and 584 - 530 = 54; 15 or fewer entries give 0.
            int maxScroll = Math.Max(0, totalRows * (CellH + Gap) - VisibleH);
            int delta = mouse.ScrollWheelValue - prev.ScrollWheelValue;
            // Wheel movement is divided by 3 and inverted, so a delta of +120 lowers _scrollY by
            // 40 toward the top. The clamp keeps the value within 0..maxScroll.
            _scrollY = Math.Clamp(_scrollY - delta / 3, 0, maxScroll);

            if (clicked && _entries.Count > 0)
            {
                for (int i = 0; i < _entries.Count; i++)
                {
                    var (x, y) = GetCellPos(i);
                    // Cells outside the visible band are skipped, matching DrawGrid, so hidden
                    // cells cannot be clicked; cells partly inside still count.
                    if (y + CellH < GridTop || y > GridTop + VisibleH) continue;
                    var cellRect = new Rectangle(x, y, CellW, CellH);
                    if (cellRect.Contains(pt))
                    {
                        OpenDetail(i);
                        return;
                    }
                }
            }
        }
        else
        {
            // 拡大表示
            if (clicked && _backToGridBtn.Contains(pt))
            {
                // The detail texture is kept when returning to the grid; the next OpenDetail call
                // disposes it.
                _mode = ViewMode.Grid;
                return;
            }
            // Each key acts on the frame it goes down, so holding it moves one entry rather than
            // one per frame.
            bool isRightKey = kb.IsKeyDown(Keys.Right) && prevKb.IsKeyUp(Keys.Right);
            bool isClickNext = clicked && _nextBtn.Contains(pt);
            bool isLeftKey = kb.IsKeyDown(Keys.Left) && prevKb.IsKeyUp(Keys.Left);
            bool isClickPrev = clicked && _prevBtn.Contains(pt);

            // These bounds keep _currentIndex inside the list. DrawDetail shows the matching
            // button only when a move in that direction is possible.
            if ((isRightKey || isClickNext) && _currentIndex < _entries.Count - 1)
            {
                OpenDetail(_currentIndex + 1);
            }

            if ((isLeftKey || isClickPrev) && _currentIndex > 0)
            {
                OpenDetail(_currentIndex - 1);
            }
        }
    }

    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var pt = _ctx.VirtualMousePoint;

        if (_mode == ViewMode.Grid)
        {
            DrawGrid(sb, pt);
        }
        else
        {
            DrawDetail(sb, pt);
        }
    }

    private void DrawGrid(SpriteBatch sb, Point pt)
    {
        _ctx.DrawString(sb, Localizer.T("Gallery"), new Vector2(20, 20), Color.White);
        UiHelper.DrawButton(sb, _ctx, _backToTitleBtn, Localizer.T("Back"), _backToTitleBtn.Contains(pt));

        if (_entries.Count == 0)
        {
            var noText = Localizer.T("No gallery items yet.");
            var sz = _ctx.MeasureString(noText);
            _ctx.DrawString(sb, noText, new Vector2((VW - sz.X) / 2, VH / 2 - sz.Y / 2), Color.Gray);
            return;
        }

        for (int i = 0; i < _entries.Count; i++)
        {
            var (x, y) = GetCellPos(i);
            // Same visibility band as the hit test in Update.
            if (y + CellH < GridTop || y > GridTop + VisibleH) continue;

            var stage     = _entries[i];
            var cell      = new Rectangle(x, y, CellW, CellH);
            bool isHover  = cell.Contains(pt);

            // セル背景
            var thumbRect = new Rectangle(x, y, CellW, ThumbH);
            sb.Draw(_ctx.Pixel, thumbRect, Color.Black);

            // サムネイル
            var tex = i < _thumbs.Length ? _thumbs[i] : null;
            // A missing thumbnail leaves the black cell background visible.
            if (tex != null)
            {
                // Centres the thumbnail in the 148x110 box; a 148x60 texture gets fit 1 and sits
                // 25 pixels down.
                float fit = Math.Min((float)CellW / tex.Width, (float)ThumbH / tex.Height);
                int dw = (int)(tex.Width * fit), dh = (int)(tex.Height * fit);
                int dx = x + (CellW - dw) / 2, dy = y + (ThumbH - dh) / 2;
                sb.Draw(tex, new Rectangle(dx, dy, dw, dh), Color.White);
            }

            // ラベル（ステージ番号）
            var labelRect = new Rectangle(x, y + ThumbH + 2, CellW, LabelH);
            // The label strip turns lighter and the border white while the pointer is over the
            // cell.
            sb.Draw(_ctx.Pixel, labelRect,
                isHover ? new Color(60, 60, 100) : new Color(30, 30, 50));
            UiHelper.DrawBorder(sb, _ctx.Pixel, cell,
                isHover ? Color.White : Color.Gray);

            // D2 pads the level to two digits, so level 3 reads "Stage 03".
            var label = $"{Localizer.T("Stage")} {stage.Level:D2}";
            var lSz = _ctx.MeasureString(label);
            float lx = x + (CellW - lSz.X) / 2f;
            float ly = y + ThumbH + 2 + (LabelH - lSz.Y) / 2f;
            UiHelper.DrawStringOutlined(sb, _ctx, label,
                new Vector2(lx, ly), Color.White, Color.Black);
        }
    }

    private void DrawDetail(SpriteBatch sb, Point pt)
    {
        // 拡大画像（1080x580 の領域に収まるよう表示）
        if (_detailTexture != null)
        {
            // Fits into the 1080x580 area between the 60-pixel header and the 80-pixel footer,
            // enlarging if needed. A 1280x720 texture gets min(0.844, 0.806) and draws at 1031x580
            // from (124, 60).
            float fit = Math.Min(
                1080f / _detailTexture.Width,
                (float)(VH - 60 - 80) / _detailTexture.Height);
            int dw = (int)(_detailTexture.Width  * fit);
            int dh = (int)(_detailTexture.Height * fit);
            int dx = (VW - dw) / 2, dy = 60 + ((VH - 60 - 80) - dh) / 2;
            sb.Draw(_detailTexture, new Rectangle(dx, dy, dw, dh), Color.White);
        }

        // ステージ名
        {
            // Detail mode is entered only through OpenDetail with an existing index, so this
            // lookup has an entry even when the image failed to load.
            var stage = _entries[_currentIndex];
            var name = $"{Localizer.T("Stage")} {stage.Level:D2}";
            var sz = _ctx.MeasureString(name);
            _ctx.DrawString(sb, name, new Vector2(VW / 2 - sz.X / 2, 16), Color.White);
        }

        // ページ番号
        {
            // Shown one-based, so the first entry reads "1 / N".
            string page = $"{_currentIndex + 1} / {_entries.Count}";
            var pSz = _ctx.MeasureString(page);
            _ctx.DrawString(sb, page, new Vector2(VW / 2 - pSz.X / 2, VH - 110), Color.LightGray);
        }

        // The previous and next buttons appear only where Update would allow the move.
        if (_currentIndex > 0)
            UiHelper.DrawButton(sb, _ctx, _prevBtn, "<", _prevBtn.Contains(pt));

        if (_currentIndex < _entries.Count - 1)
            UiHelper.DrawButton(sb, _ctx, _nextBtn, ">", _nextBtn.Contains(pt));

        UiHelper.DrawButton(sb, _ctx, _backToGridBtn, Localizer.T("Back"), _backToGridBtn.Contains(pt));
    }
}
