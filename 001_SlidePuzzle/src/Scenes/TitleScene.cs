/*
 * Runs the title menu. The constructor lays out fixed button rectangles, loads an optional
 * background image scaled to fit the virtual screen, and starts the menu BGM. Update turns a fresh
 * left click into a requested next scene, an exit flag on the shared context, or an open quit
 * confirmation. Draw paints the menu first and the confirmation overlay last, and while that
 * overlay is open Update only reacts to its Yes and No buttons.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Encryption;
using System.Drawing;
using Color = Microsoft.Xna.Framework.Color;
using Point = Microsoft.Xna.Framework.Point;
using Rectangle = Microsoft.Xna.Framework.Rectangle;

namespace SlidePuzzle.Scenes;

public class TitleScene : IScene, IDisposable
{
    private readonly GameContext _ctx;
    /// <summary>
    /// Set by a click and never cleared here, so the owner reads NextScene to switch scenes.
    /// </summary>
    private SceneEnum? _nextScene;
    public SceneEnum? NextScene => _nextScene;

    /// <summary>
    /// Stays null when no image is configured, the file is missing or loading throws, and Draw then
    /// skips the background.
    /// </summary>
    private Texture2D? _bgTexture;

    public void Dispose() => _bgTexture?.Dispose();

    private readonly Rectangle _startBtn;
    private readonly Rectangle _galleryBtn;
    private readonly Rectangle _optionsBtn;
    private readonly Rectangle _exitBtn;

    private readonly Rectangle _confirmYesBtn;
    private readonly Rectangle _confirmNoBtn;
    /// <summary>
    /// True while the quit confirmation is shown, which sends every click to the Yes and No buttons
    /// only.
    /// </summary>
    private bool _confirmExit;

    public TitleScene(GameContext ctx, GraphicsDevice gd)
    {
        _ctx = ctx;
        int mid = GameConstants.VirtualWidth / 2; // 640
        int midY = GameConstants.VirtualHeight / 2; // 360

        // The four menu buttons are 200 by 50 and stacked 75 pixels apart, leaving a 25 pixel gap
        // between neighbours.
        _startBtn   = new Rectangle(mid - 100, midY - 112, 200, 50);
        _galleryBtn = new Rectangle(mid - 100, midY - 37,  200, 50);
        _optionsBtn = new Rectangle(mid - 100, midY + 38,  200, 50);
        _exitBtn    = new Rectangle(mid - 100, midY + 113, 200, 50);

        // Yes ends 10 pixels left of mid and No starts 10 pixels right of it, so they never
        // overlap and one click hits at most one.
        _confirmYesBtn = new Rectangle(mid - 140, 340, 130, 40);
        _confirmNoBtn  = new Rectangle(mid + 10, 340, 130, 40);

        LoadBgTexture(ctx, gd);

        // タイトル BGM 再生
        string titleBgm = string.IsNullOrEmpty(ctx.GlobalSettings.MenuBgmPath) ? "" : ctx.GetAbsolutePath(ctx.GlobalSettings.MenuBgmPath);
        ctx.Audio.PlayBgm(titleBgm);
    }

    private void LoadBgTexture(GameContext ctx, GraphicsDevice gd)
    {
        string path = ctx.GlobalSettings.TopMenuImagePath;
        if (string.IsNullOrEmpty(path)) return;
        string abs = ctx.GetAbsolutePath(path);
        if (!File.Exists(abs)) return;

        try
        {
            // A .dat extension in any letter case is decrypted through ImageEncryptor, and any
            // other extension is read as plain image bytes.
            byte[] rawBytes = Path.GetExtension(abs).Equals(".dat", StringComparison.OrdinalIgnoreCase)
                ? ImageEncryptor.Decrypt(abs)
                : File.ReadAllBytes(abs);

            // Any exception from reading, decrypting or decoding is caught below, which leaves
            // _bgTexture null instead of failing scene construction.
            _bgTexture = LoadTextureFit(gd, rawBytes, GameConstants.VirtualWidth, GameConstants.VirtualHeight);
        }
        catch { }
    }

    /// <summary>
    /// 画像を maxW×maxH に収まるようにアスペクト比を維持しながら縮小して Texture2D を返す。
    /// 小さい画像はそのまま（拡大しない）。
    /// </summary>
    private static Texture2D LoadTextureFit(GraphicsDevice gd, byte[] imgBytes, int maxW, int maxH)
    {
        using var systemImg = Image.FromStream(new MemoryStream(imgBytes));
        // Scale is capped at 1 and follows the tighter axis: 2560 by 1440 into 1280 by 720 gives
        // 0.5 and a 1280 by 720 texture, while 640 by 480 gives 1.
        float scale = Math.Min(1f, Math.Min((float)maxW / systemImg.Width, (float)maxH / systemImg.Height));
        // An image that already fits is decoded again from the original bytes, so systemImg only
        // supplies its size.
        if (scale >= 1f)
            return Texture2D.FromStream(gd, new MemoryStream(imgBytes));

        // The Max guard keeps a very thin image from truncating to a zero-sized bitmap.
        int w = Math.Max(1, (int)(systemImg.Width * scale));
        int h = Math.Max(1, (int)(systemImg.Height * scale));
        using var resized = new Bitmap(systemImg, w, h);
        using var stream = new MemoryStream();
        resized.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
        // Save leaves the stream at its end, so it is rewound before the texture reads it.
        stream.Position = 0;
        return Texture2D.FromStream(gd, stream);
    }

    public void Update(GameTime t, MouseState mouse, MouseState prev, KeyboardState _, KeyboardState __)
    {
        // Acts only on the frame the left button goes down after being up, so a held button fires
        // once, and keyboard input is ignored.
        if (mouse.LeftButton != ButtonState.Pressed || prev.LeftButton != ButtonState.Released) return;
        var pt = new Point(mouse.X, mouse.Y);

        if (_confirmExit)
        {
            // Yes only raises the exit flag on the shared context and leaves the actual quitting
            // to the code that reads it.
            if (_confirmYesBtn.Contains(pt)) _ctx.ExitRequested = true;
            if (_confirmNoBtn.Contains(pt)) _confirmExit = false;
            return;
        }

        if (_startBtn.Contains(pt))   { _nextScene = SceneEnum.StageSelect; return; }
        if (_galleryBtn.Contains(pt)) { _nextScene = SceneEnum.Gallery;     return; }
        if (_optionsBtn.Contains(pt)) { _nextScene = SceneEnum.Options;     return; }
        if (_exitBtn.Contains(pt)) { _confirmExit = true; return; }
    }

    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var mouse = _ctx.VirtualMousePoint;

        // 背景
        if (_bgTexture != null)
            sb.Draw(_bgTexture, new Rectangle(0, 0, GameConstants.VirtualWidth, GameConstants.VirtualHeight), Color.White);

        // ゲームタイトル
        string gameTitle = string.IsNullOrWhiteSpace(_ctx.GlobalSettings.Title) ? "SLIDE PUZZLE" : _ctx.GlobalSettings.Title;
        Vector2 ts = _ctx.MeasureString(gameTitle);
        var titlePos = new Vector2(GameConstants.VirtualWidth / 2 - ts.X / 2, GameConstants.VirtualHeight * 0.22f);
        // The title falls back to fixed text when none is set, is centred at 22 percent of the
        // height, and its panel pads it by 16 pixels on each side and 10 above and below.
        var titleBg = new Rectangle((int)(titlePos.X - 16), (int)(titlePos.Y - 10), (int)(ts.X + 32), (int)(ts.Y + 20));
        UiHelper.DrawHudPanel(sb, _ctx.Pixel, titleBg, new Color(0, 0, 0, 160));
        _ctx.DrawString(sb, gameTitle, titlePos, Color.White);

        // 作者（右下）
        if (!string.IsNullOrWhiteSpace(_ctx.GlobalSettings.Author))
        {
            string authorText = "by " + _ctx.GlobalSettings.Author;
            Vector2 authorSize = _ctx.MeasureString(authorText);
            // The extra 14 pixels leave room for the padding: the panel starts 12 left and 8 above
            // the text and is 24 wider and 16 taller, so its right and bottom edges end 14 pixels
            // inside the screen.
            var authorPos = new Vector2(GameConstants.VirtualWidth - authorSize.X - 12 - 14, GameConstants.VirtualHeight - authorSize.Y - 8 - 14);
            var authorBg = new Rectangle((int)(authorPos.X - 12), (int)(authorPos.Y - 8), (int)(authorSize.X + 24), (int)(authorSize.Y + 16));
            UiHelper.DrawHudPanel(sb, _ctx.Pixel, authorBg, new Color(0, 0, 0, 160));
            _ctx.DrawString(sb, authorText, authorPos, Color.LightGray);
        }

        UiHelper.DrawButton(sb, _ctx, _startBtn,   Localizer.T("Start"),   _startBtn.Contains(mouse));
        UiHelper.DrawButton(sb, _ctx, _galleryBtn, Localizer.T("Gallery"), _galleryBtn.Contains(mouse));
        UiHelper.DrawButton(sb, _ctx, _optionsBtn, Localizer.T("Options"), _optionsBtn.Contains(mouse));
        UiHelper.DrawButton(sb, _ctx, _exitBtn,    Localizer.T("Exit"),    _exitBtn.Contains(mouse));

        // 体験版表示（右下）
        Vector2 cs = _ctx.MeasureString("Trial Version");
        _ctx.DrawString(sb, "Trial Version", new Vector2(GameConstants.VirtualWidth - cs.X - 12, GameConstants.VirtualHeight - cs.Y - 8), Color.Yellow);

        if (_confirmExit)
        {
            // Drawn after everything else, this translucent black layer dims the whole menu behind
            // the dialog.
            sb.Draw(_ctx.Pixel, new Rectangle(0, 0, GameConstants.VirtualWidth, GameConstants.VirtualHeight), new Color(0, 0, 0, 180));
            string q = Localizer.T("Quit?");
            Vector2 qs = _ctx.MeasureString(q);
            _ctx.DrawString(sb, q, new Vector2(GameConstants.VirtualWidth / 2 - qs.X / 2, 280), Color.White);
            UiHelper.DrawButton(sb, _ctx, _confirmYesBtn, Localizer.T("Yes"), _confirmYesBtn.Contains(mouse));
            UiHelper.DrawButton(sb, _ctx, _confirmNoBtn,  Localizer.T("No"),  _confirmNoBtn.Contains(mouse));
        }

    }
}
