/*
 * Shows the result screen after a stage is finished. The constructor reads the shared GameContext
 * to decide whether a following stage exists and whether the whole set is cleared, picks the
 * button layout to match, and loads the stage's reward image once. Update turns a completed click
 * on a button into a requested scene change, exposed through NextScene, and advances the shared
 * stage index on the next-stage path. Draw stacks the title, the reward image or a fallback
 * message, the optional all-clear text and the buttons from top to bottom, each placed according
 * to the height used above it.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;

namespace SlidePuzzle.Scenes;

/// <summary>ステージクリア画面</summary>
public class ClearScene : IScene, IDisposable
{
    private readonly GameContext _ctx;
    private readonly GraphicsDevice _gd;
    private SceneEnum? _nextScene;
    private Texture2D? _rewardTexture;
    private readonly bool _hasNext;
    private readonly bool _isAllCleared;

    private const int VW = 1280, VH = 720, CX = VW / 2;
    private readonly Rectangle _nextBtn;
    private readonly Rectangle _selectBtn;

    public SceneEnum? NextScene => _nextScene;

    public void Dispose() => _rewardTexture?.Dispose();

    public ClearScene(GameContext ctx, GraphicsDevice gd)
    {
        _ctx = ctx; _gd = gd;
        // True when at least one stage follows. With 3 stages and index 2, 2 + 1 < 3 is false, so
        // the last stage never offers a next button.
        _hasNext = _ctx.CurrentStageIndex + 1 < _ctx.Stages.Count;
        // The all-clear title and message appear only on the last stage, and only when the context
        // also reports every stage cleared.
        _isAllCleared = !_hasNext && _ctx.IsAllCleared();
        if (_hasNext)
        {
            // The buttons sit at 640..686 in a 720-high view. Two 200-wide buttons with a 20 gap
            // span 430..850, centred on 640.
            _nextBtn   = new Rectangle(430, VH - 80, 200, 46);
            _selectBtn = new Rectangle(650, VH - 80, 200, 46);
        }
        else
        {
            // Update and Draw both guard this button with _hasNext as well.
            _nextBtn   = Rectangle.Empty; // next ボタン不要
            // When it stands alone, the select button spans 540..740, centred on 640.
            _selectBtn = new Rectangle(540, VH - 80, 200, 46);
        }
        LoadRewardTexture();
    }

    private void LoadRewardTexture()
    {
        if (_ctx.Stages.Count == 0) return;
        var stage = _ctx.Stages[_ctx.CurrentStageIndex];
        if (string.IsNullOrEmpty(stage.RewardImagePath)) return;
        // Any failure in resolving, reading, decrypting or decoding leaves the texture null, and
        // Draw then shows the text fallback instead.
        try
        {
            var path = _ctx.GetAbsolutePath(stage.RewardImagePath);
            // Files ending in .dat, in any letter case, are decrypted into image bytes; any other
            // extension is read as-is.
            byte[] bytes = Path.GetExtension(path).Equals(".dat", StringComparison.OrdinalIgnoreCase)
                ? ImageEncryptor.Decrypt(path)
                : File.ReadAllBytes(path);
            // 最大サイズ（840x450）に縮小して読み込む
            _rewardTexture = LoadTextureFit(_gd, bytes, maxW: 840, maxH: 450);
        }
        catch { _rewardTexture = null; }
    }

    private static Texture2D LoadTextureFit(GraphicsDevice gd, byte[] imgBytes, int maxW, int maxH)
    {
        // System.Drawing decodes the image only to learn its size and to resize it; the texture
        // itself is built from encoded bytes.
        using var image = System.Drawing.Image.FromStream(new MemoryStream(imgBytes));
        float fitScale = Math.Min((float)maxW / image.Width,
                                  (float)maxH / image.Height);
        // 拡大はしない
        fitScale = Math.Min(fitScale, 1.0f);
        // Images already within the box are uploaded from the original bytes unchanged. A 1680x900
        // image gets min(0.5, 0.5) = 0.5 and is reduced to 840x450.
        if (fitScale >= 1.0f) return Texture2D.FromStream(gd, new MemoryStream(imgBytes));
        // Max(1, …) keeps each side at least one pixel for very thin images.
        int dw = Math.Max(1, (int)(image.Width  * fitScale));
        int dh = Math.Max(1, (int)(image.Height * fitScale));
        using var resized = new System.Drawing.Bitmap(image, dw, dh);
        using var ms = new MemoryStream();
        resized.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
        // The stream is rewound after Save so FromStream reads the PNG from its first byte.
        ms.Position = 0;
        return Texture2D.FromStream(gd, ms);
    }

    public void Update(GameTime gameTime, MouseState mouse, MouseState prev,
                       KeyboardState _, KeyboardState __)
    {
        // A click counts on the frame the left button is released after being held, so one press
        // triggers one action.
        bool clicked = mouse.LeftButton == ButtonState.Released &&
                       prev.LeftButton  == ButtonState.Pressed;
        if (!clicked) return;
        var pt = new Point(mouse.X, mouse.Y);

        if (_hasNext && _nextBtn.Contains(pt))
        {
            // The shared index is advanced here so the context names the following stage when
            // PuzzlePlay is requested.
            _ctx.CurrentStageIndex++;
            _nextScene = SceneEnum.PuzzlePlay;
            return;
        }
        if (_selectBtn.Contains(pt))
        {
            _nextScene = SceneEnum.StageSelect;
        }
    }

    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var vmp = _ctx.VirtualMousePoint;

        // タイトル
        string title = _isAllCleared ? Localizer.T("ALL CLEAR!") : Localizer.T("CLEAR!");
        var titleSz = _ctx.MeasureString(title);
        _ctx.DrawString(sb, title, new Vector2(CX - titleSz.X / 2f, 20f), Color.Yellow);

        // 報酬画像プレビュー（全体クリア時はメッセージスペースを確保するため少し小さく）
        int previewMaxH = _isAllCleared ? 380 : 450;
        int imgY = 70;
        if (_rewardTexture != null)
        {
            // The image fits within 1180 wide by previewMaxH high and, unlike the load step, can
            // be enlarged: a 400x300 texture gets min(2.95, 1.5) = 1.5 and draws at 600x450.
            float fit  = Math.Min(1180f / _rewardTexture.Width,
                                  (float)previewMaxH / _rewardTexture.Height);
            int dw = (int)(_rewardTexture.Width  * fit);
            int dh = (int)(_rewardTexture.Height * fit);
            sb.Draw(_rewardTexture, new Rectangle((VW - dw) / 2, imgY, dw, dh), Color.White);
            // imgY becomes the top of whatever is drawn next, 6 pixels below the image.
            imgY += dh + 6;
        }
        else
        {
            // 報酬画像なし: メッセージのみ
            string msg = Localizer.T("Congratulations!");
            var msgSz = _ctx.MeasureString(msg);
            _ctx.DrawString(sb, msg, new Vector2(CX - msgSz.X / 2f, _isAllCleared ? 200f : 300f), Color.White);
            // Without an image, the next block starts 60 pixels below the fallback message.
            imgY = _isAllCleared ? 260 : 360;
        }

        // 全体クリア時：グローバルメッセージを表示
        if (_isAllCleared && !string.IsNullOrWhiteSpace(_ctx.GlobalSettings.AllClearMessage))
        {
            var lines = _ctx.GlobalSettings.AllClearMessage
                .Split(new[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
            // Text starts below the image but no lower than 540, and lines past 620 are dropped so
            // they stay above the buttons at 640. For example, a 450-high image gives imgY 526, so
            // the first line sits at 526.
            float my = Math.Min(imgY, VH - 180);
            foreach (var line in lines)
            {
                if (my > VH - 100) break;
                // A line that fails to measure or draw is skipped, but the y position still
                // advances.
                try
                {
                    var sz = _ctx.MeasureString(line);
                    _ctx.DrawString(sb, line, new Vector2(CX - sz.X / 2f, my), Color.LightYellow);
                }
                catch { }
                // Lines advance by half the font's line spacing, so consecutive lines are packed
                // tighter than normal text.
                my += _ctx.Font.LineSpacing * 0.5f;
            }
        }

        // The hover highlight uses the context's virtual mouse point.
        if (_hasNext)
            UiHelper.DrawButton(sb, _ctx, _nextBtn, Localizer.T("Next Stage"), _nextBtn.Contains(vmp));
        UiHelper.DrawButton(sb, _ctx, _selectBtn, Localizer.T("Stage Select"), _selectBtn.Contains(vmp));
    }
}
