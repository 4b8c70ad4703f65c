/*
 * Shows the options screen on a fixed 1280x720 virtual layout. The constructor copies the player's
 * preferences into local fields, and clicks on button rectangles built once there edit those
 * copies; CommitSettings writes them back when the player leaves through Back or Licenses. Update
 * acts on the release edge of the left button and sends each click to the first of these that is
 * active: the gallery password dialog, then the delete-save confirmation, then the main controls.
 * Volume reaches the audio object on every click and language is applied and saved at once, while
 * resolution and window mode take effect only on commit. Draw paints the same rectangles and lays
 * whichever dialog is open over them; NextScene stays null until the scene should switch.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

namespace SlidePuzzle.Scenes;

public class OptionsScene : IScene
{
    private readonly GameContext _ctx;
    /// <summary>
    /// Scene that Back switches to; Licenses always goes to SceneEnum.License instead.
    /// </summary>
    private readonly SceneEnum   _returnTo;
    /// <summary>
    /// Set by Back or Licenses and never cleared here, so it is null for as long as the scene
    /// should stay active.
    /// </summary>
    private SceneEnum? _nextScene;
    public SceneEnum? NextScene => _nextScene;

    // 仮の設定値
    private int _masterVolume;
    private int _bgmVolume;
    private int _seVolume;
    /// <summary>
    /// Start as the stored preference strings; if one matches no entry in Resolutions or
    /// WindowModes, no button is drawn as selected until the player clicks one.
    /// </summary>
    private string _resolution;
    private string _windowMode;

    // レイアウト定数
    private const int LabelX   = 160;
    private const int ValueX   = 460;
    private const int BtnW     = 30;
    private const int BtnH     = 30;
    private const int RowH     = 48;
    private const int BarW     = 160;
    private const int BarH     = 20;
    /// <summary>
    /// With BarW 160 and nine 2-px gaps, each of the ten blocks is (160 - 18) / 10 = 14 px wide, so
    /// the drawn bar spans 158 px.
    /// </summary>
    private const int BlockGap = 2;

    /// <summary>
    /// Every row and button is centred on _cx, which is 640 here.
    /// </summary>
    private readonly int _vw, _vh, _cx;
    private readonly int _volBaseY;
    private readonly int _dispBaseY;
    private readonly int _modeBaseY;
    private readonly int _langBaseY;
    private readonly int _backBtnY;

    private readonly Rectangle _backBtn;

    /// <summary>
    /// Index 0 is master, 1 is BGM and 2 is SE; Update's vols array and Draw's labels and vols
    /// arrays rely on the same order.
    /// </summary>
    private readonly Rectangle[] _minusBtns = new Rectangle[3];   // Master, BGM, SE
    private readonly Rectangle[] _plusBtns  = new Rectangle[3];

    private readonly Rectangle[] _resBtns  = new Rectangle[2];    // 1280x720 / 1920x1080
    private readonly Rectangle[] _modeBtns = new Rectangle[3];    // Windowed / Fullscreen / Borderless

    /// <summary>
    /// These strings are stored in preferences and compared with them by equality, so renaming one
    /// stops an existing stored value from matching any button.
    /// </summary>
    private static readonly string[] Resolutions  = { "1280x720", "1920x1080" };
    private static readonly string[] WindowModes  = { "Windowed", "Fullscreen", "Borderless" };
    /// <summary>
    /// Languages holds the stored codes and LanguageLabels the text shown on the buttons; both must
    /// keep the same length and order, and _langBtns is sized 2 to match.
    /// </summary>
    private static readonly string[] Languages    = ["En", "Ja"];
    private static readonly string[] LanguageLabels = ["EN", "JA"];
    private string _language;
    private readonly Rectangle[] _langBtns = new Rectangle[2];

    private readonly Rectangle _deleteSaveBtn;
    private readonly Rectangle _licenseBtn;
    private readonly Rectangle _confirmYesBtn;
    private readonly Rectangle _confirmNoBtn;
    /// <summary>
    /// While set, every click goes only to the Yes/No buttons of the confirmation.
    /// </summary>
    private bool _confirmDeleteSave;

    // ギャラリー解放ダイアログ
    private bool     _showGalleryUnlock;
    /// <summary>
    /// Holds the typed password in plain form; only its length is drawn, as asterisks.
    /// </summary>
    private string   _galleryPwInput       = "";
    private bool     _galleryPwWrong;
    private readonly Rectangle _galleryUnlockBtn;
    private readonly Rectangle _unlockApplyBtn;
    private readonly Rectangle _unlockCloseBtn;

    public OptionsScene(GameContext ctx, SceneEnum returnTo)
    {
        _ctx      = ctx;
        _returnTo = returnTo;
        _masterVolume = ctx.UserPreferences.MasterVolume;
        _bgmVolume    = ctx.UserPreferences.BgmVolume;
        _seVolume     = ctx.UserPreferences.SeVolume;
        _resolution   = ctx.UserPreferences.Resolution;
        _windowMode   = ctx.UserPreferences.WindowMode;
        // A missing language falls back to "En", so one language button is highlighted from the
        // start.
        _language     = ctx.UserPreferences.Language ?? "En";

        const int vw = 1280, vh = 720;
        _vw = vw; _vh = vh; _cx = vw / 2;

        _volBaseY  = 160;
        _dispBaseY = 340;
        _modeBaseY = 430;
        _langBaseY = 526;
        _backBtnY  = vh - 80;

        // These builders read the base Y fields, so they must run after those are assigned above.
        BuildVolumeBtns();
        BuildDisplayBtns();
        BuildLanguageBtns();

        const int sideW = 180;
        _backBtn       = new Rectangle(_cx + 110, _backBtnY, sideW, 44);
        _deleteSaveBtn = new Rectangle(_cx - 90,  _backBtnY, sideW, 44);
        _licenseBtn    = new Rectangle(_cx - 290, _backBtnY, sideW, 44);
        // Sits 54 px above the bottom row, at y 586 over the delete button (x 550).
        _galleryUnlockBtn = new Rectangle(_cx - 90, _backBtnY - 54, sideW, 44);

        // 確認ダイアログ（画面中央）
        _confirmYesBtn = new Rectangle(_cx - 140, 340, 130, 40);
        // Yes spans x 500 to 630 and No spans x 650 to 780, leaving a 20-px gap around the centre.
        _confirmNoBtn  = new Rectangle(_cx + 10,  340, 130, 40);

        // ギャラリー解放ダイアログ
        _unlockApplyBtn = new Rectangle(_cx - 140, 400, 130, 40);
        _unlockCloseBtn = new Rectangle(_cx + 10,  400, 130, 40);
    }

    // ---- ボタン配置計算 ----

    private void BuildVolumeBtns()
    {
        // barLeft = 640 - 80 = 560, so minus buttons start at 560 - 30 - 8 = 522 and plus buttons
        // at 560 + 160 + 8 = 728.
        int barLeft = _cx - BarW / 2;

        for (int i = 0; i < 3; i++)
        {
            int rowY = _volBaseY + i * RowH;
            // Moves the 30-px button up by 5 px so it is centred on the 20-px bar; rows sit at y
            // 160, 208 and 256.
            int y    = rowY - (BtnH - BarH) / 2;
            _minusBtns[i] = new Rectangle(barLeft - BtnW - 8, y,             BtnW, BtnH);
            _plusBtns[i]  = new Rectangle(barLeft + BarW + 8, y,             BtnW, BtnH);
        }
    }

    private void BuildDisplayBtns()
    {
        // Two 160-px buttons with a 12-px gap make 332 px, so left = 640 - 166 = 474 and buttons
        // start at 474 and 646 (stride 172 = 160 + 12).
        int rowW = Resolutions.Length * 160 + (Resolutions.Length - 1) * 12;
        int left = _cx - rowW / 2;
        for (int i = 0; i < Resolutions.Length; i++)
            _resBtns[i] = new Rectangle(left + i * 172, _dispBaseY, 160, 36);

        // Three buttons make 504 px, so they start at 388, 560 and 732.
        int mw = WindowModes.Length * 160 + (WindowModes.Length - 1) * 12;
        int ml = _cx - mw / 2;
        for (int i = 0; i < WindowModes.Length; i++)
            _modeBtns[i] = new Rectangle(ml + i * 172, _modeBaseY, 160, 36);
    }

    private void BuildLanguageBtns()
    {
        // Two 80-px buttons plus a 12-px gap make 172 px, placing them at x 554 and 646.
        int rowW = Languages.Length * 80 + (Languages.Length - 1) * 12;
        int left = _cx - rowW / 2;
        for (int i = 0; i < Languages.Length; i++)
            _langBtns[i] = new Rectangle(left + i * (80 + 12), _langBaseY, 80, 36);
    }

    // ---- 更新 ----

    public void Update(GameTime gt, MouseState mouse, MouseState prev, KeyboardState kb, KeyboardState prevKb)
    {
        // A click counts on the frame the button comes back up, so holding the button does not
        // repeat the action.
        bool clicked = mouse.LeftButton == ButtonState.Released &&
                       prev.LeftButton  == ButtonState.Pressed;
        Point mp = new Point(mouse.X, mouse.Y);

        // ギャラリー解放ダイアログ（最優先）
        if (_showGalleryUnlock)
        {
            // テキスト入力
            if (!string.IsNullOrEmpty(_ctx.TextInputBuffer))
            {
                // The shared buffer is cleared after being appended so the same characters are not
                // added again next frame; new input hides the wrong-password message.
                _galleryPwInput += _ctx.TextInputBuffer;
                _ctx.TextInputBuffer = "";
                _galleryPwWrong = false;
            }
            // Backspace also needs a fresh press, so each press removes exactly one character.
            if (kb.IsKeyDown(Keys.Back) && !prevKb.IsKeyDown(Keys.Back) && _galleryPwInput.Length > 0)
            { _galleryPwInput = _galleryPwInput[..^1]; _galleryPwWrong = false; }
            if (clicked)
            {
                if (_unlockApplyBtn.Contains(mp))
                {
                    if (_galleryPwInput == _ctx.GlobalSettings.GalleryPassword)
                    {
                        _ctx.GalleryUnlocked = true;
                        // The dialog closes and the input is cleared only on a match; otherwise
                        // the text stays so the player can correct it.
                        _ctx.SavePreferences();
                        _showGalleryUnlock = false;
                        _galleryPwInput = "";
                        _galleryPwWrong = false;
                    }
                    else _galleryPwWrong = true;
                }
                if (_unlockCloseBtn.Contains(mp))
                { _showGalleryUnlock = false; _galleryPwInput = ""; _galleryPwWrong = false; }
            }
            // Returning here on every frame while the dialog is open keeps the controls
            // underneath, including the delete-save button, from reacting.
            return;
        }

        if (!clicked) return;

        // 確認ダイアログ（OptionsScene内、最優先）
        if (_confirmDeleteSave)
        {
            // Yes deletes and closes the dialog but leaves NextScene untouched, so the player
            // stays on this screen.
            if (_confirmYesBtn.Contains(mp))
            {
                _ctx.DeleteSave();
                _confirmDeleteSave = false;
            }
            if (_confirmNoBtn.Contains(mp))
                _confirmDeleteSave = false;
            return;
        }

        // 音量 - / +
        int[] vols = { _masterVolume, _bgmVolume, _seVolume };
        // Each press moves one step within 0 to 10: at 10 a plus click leaves 10, and at 0 a minus
        // click leaves 0.
        for (int i = 0; i < 3; i++)
        {
            if (_minusBtns[i].Contains(mp)) vols[i] = Math.Max(0, vols[i] - 1);
            if (_plusBtns[i].Contains(mp))  vols[i] = Math.Min(10, vols[i] + 1);
        }
        _masterVolume = vols[0];
        _bgmVolume    = vols[1];
        _seVolume     = vols[2];
        // Audio gets the working values at once so the change is heard, while UserPreferences
        // keeps the old values until CommitSettings.
        _ctx.Audio.MasterVolume = _masterVolume;
        _ctx.Audio.BgmVolume    = _bgmVolume;
        _ctx.Audio.SeVolume     = _seVolume;

        // 解像度
        for (int i = 0; i < Resolutions.Length; i++)
            if (_resBtns[i].Contains(mp)) _resolution = Resolutions[i];

        // 画面モード
        for (int i = 0; i < WindowModes.Length; i++)
            if (_modeBtns[i].Contains(mp)) _windowMode = WindowModes[i];

        // 言語
        for (int i = 0; i < Languages.Length; i++)
            if (_langBtns[i].Contains(mp))
            {
                // Unlike the other settings, language is applied and saved here at once;
                // CommitSettings later writes the same value again.
                _language = Languages[i];
                _ctx.ApplyLanguage(_language);
                _ctx.UserPreferences.Language = _language;
                _ctx.SavePreferences();
            }

        // Only opens the confirmation; nothing is deleted until Yes is clicked.
        if (_deleteSaveBtn.Contains(mp)) { _confirmDeleteSave = true; return; }
        // The unlock button only responds when a gallery password is set, matching the condition
        // under which Draw shows it. Text typed before the dialog opened (such as P for pause) is
        // dropped so that it does not become part of the password.
        if (!string.IsNullOrEmpty(_ctx.GlobalSettings.GalleryPassword) && _galleryUnlockBtn.Contains(mp))
        { _showGalleryUnlock = true; _ctx.TextInputBuffer = ""; return; }
        // Committing before switching ensures the edited values are saved and applied when the
        // scene changes.
        if (_licenseBtn.Contains(mp)) { CommitSettings(); _nextScene = SceneEnum.License; return; }
        if (_backBtn.Contains(mp)) { CommitSettings(); _nextScene = _returnTo; }
    }

    private void CommitSettings()
    {
        // Must be worked out before the assignments below overwrite the stored resolution and
        // mode; afterwards both sides would be equal.
        bool resChanged  = _resolution != _ctx.UserPreferences.Resolution
                        || _windowMode  != _ctx.UserPreferences.WindowMode;

        _ctx.UserPreferences.MasterVolume = _masterVolume;
        _ctx.UserPreferences.BgmVolume    = _bgmVolume;
        _ctx.UserPreferences.SeVolume     = _seVolume;
        _ctx.UserPreferences.Resolution   = _resolution;
        _ctx.UserPreferences.WindowMode   = _windowMode;
        _ctx.UserPreferences.Language     = _language;

        _ctx.ApplyPreferencesToAudio();

        // The display is reapplied only when resolution or window mode differ from what was
        // stored, not after volume or language edits.
        if (resChanged)
            _ctx.ApplyDisplaySettings.Invoke();

        _ctx.SavePreferences();
    }

    // ---- 描画 ----

    public void Draw(SpriteBatch sb, GraphicsDevice gd)
    {
        // Hover highlighting tests the context's virtual mouse point against the same rectangles
        // Update uses.
        Point mp = _ctx.VirtualMousePoint;

        // The title's top sits at 720 * 0.10 = 72 px.
        DrawCenteredText(sb, Localizer.T("OPTIONS"), _vh * 0.10f, Color.White, 1.5f);

        // 音量行
        DrawCenteredText(sb, Localizer.T("Volume"), _volBaseY - 40, Color.LightGray, 1f);
        // Only the master label is localised; "BGM" and "SE" are shown as written.
        string[] labels = { Localizer.T("Master"), "BGM", "SE" };
        int[] vols = { _masterVolume, _bgmVolume, _seVolume };
        for (int i = 0; i < 3; i++)
            DrawVolumeRow(sb, mp, i, labels[i], vols[i]);

        // 解像度
        DrawCenteredText(sb, Localizer.T("Resolution"), _dispBaseY - 30, Color.LightGray, 1f);
        for (int i = 0; i < Resolutions.Length; i++)
        {
            bool selected = _resolution == Resolutions[i];
            bool hover    = _resBtns[i].Contains(mp);
            DrawOptionBtn(sb, _resBtns[i], Resolutions[i], selected, hover);
        }

        // 画面モード
        DrawCenteredText(sb, Localizer.T("Window Mode"), _modeBaseY - 30, Color.LightGray, 1f);
        for (int i = 0; i < WindowModes.Length; i++)
        {
            bool selected = _windowMode == WindowModes[i];
            bool hover    = _modeBtns[i].Contains(mp);
            DrawOptionBtn(sb, _modeBtns[i], Localizer.T(WindowModes[i]), selected, hover);
        }

        // 言語
        DrawCenteredText(sb, Localizer.T("Language"), _langBaseY - 30, Color.LightGray, 1f);
        for (int i = 0; i < Languages.Length; i++)
        {
            bool selected = _language == Languages[i];
            bool hover    = _langBtns[i].Contains(mp);
            DrawOptionBtn(sb, _langBtns[i], LanguageLabels[i], selected, hover);
        }

        // ギャラリー解放ボタン（GalleryPassword設定時のみ表示）
        if (!string.IsNullOrEmpty(_ctx.GlobalSettings.GalleryPassword))
            UiHelper.DrawButton(sb, _ctx, _galleryUnlockBtn,
                Localizer.T(_ctx.GalleryUnlocked ? "Gallery: ON" : "Gallery Unlock"),
                _galleryUnlockBtn.Contains(mp));
        UiHelper.DrawButton(sb, _ctx, _licenseBtn,    Localizer.T("Licenses"),    _licenseBtn.Contains(mp));
        UiHelper.DrawButton(sb, _ctx, _deleteSaveBtn, Localizer.T("Delete Save"), _deleteSaveBtn.Contains(mp));
        UiHelper.DrawButton(sb, _ctx, _backBtn, Localizer.T("Back"), _backBtn.Contains(mp));

        // ギャラリー解放ダイアログ
        if (_showGalleryUnlock)
        {
            // A 180-alpha black rectangle over the full screen dims the controls behind the
            // dialog.
            sb.Draw(_ctx.Pixel, new Rectangle(0, 0, _vw, _vh), new Color(0, 0, 0, 180));
            DrawCenteredText(sb, Localizer.T("Enter Gallery Password"), 260, Color.White);
            string stars = new string('*', _galleryPwInput.Length);
            // Empty input is measured as one space so the centring calculation always has text to
            // measure.
            Vector2 tw = _ctx.MeasureString(stars == "" ? " " : stars);
            sb.Draw(_ctx.Pixel, new Rectangle(_cx - 120, 300, 240, 36), new Color(40, 40, 60));
            _ctx.DrawString(sb, stars, new Vector2(_cx - tw.X / 2f, 307), Color.White);
            if (_galleryPwWrong)
                DrawCenteredText(sb, Localizer.T("Wrong password"), 345, Color.Red);
            UiHelper.DrawButton(sb, _ctx, _unlockApplyBtn, Localizer.T("Unlock"), _unlockApplyBtn.Contains(mp));
            UiHelper.DrawButton(sb, _ctx, _unlockCloseBtn, Localizer.T("Cancel"), _unlockCloseBtn.Contains(mp));
        }

        // 確認ダイアログ（最後に描いて最前面）
        if (_confirmDeleteSave)
        {
            // Drawn after everything else so the confirmation sits on top.
            sb.Draw(_ctx.Pixel, new Rectangle(0, 0, _vw, _vh), new Color(0, 0, 0, 180));
            DrawCenteredText(sb, Localizer.T("Delete save data?"), 280, Color.White);
            UiHelper.DrawButton(sb, _ctx, _confirmYesBtn, Localizer.T("Yes"), _confirmYesBtn.Contains(mp));
            UiHelper.DrawButton(sb, _ctx, _confirmNoBtn,  Localizer.T("No"),  _confirmNoBtn.Contains(mp));
        }
    }

    private void DrawVolumeRow(SpriteBatch sb, Point pt, int idx, string label, int value)
    {
        // Must give the same barLeft and row Y as BuildVolumeBtns, or the bar would drift away
        // from its buttons.
        int barLeft = _cx - BarW / 2;
        int rowY    = _volBaseY + idx * RowH;

        // ラベル（バーの左側）
        Vector2 lsz = _ctx.MeasureString(label);
        // The label is right-aligned 12 px left of the minus button and vertically centred on the
        // 20-px bar.
        _ctx.DrawString(sb, label,
            new Vector2(_minusBtns[idx].Left - lsz.X - 12, rowY + (BarH - lsz.Y) / 2),
            Color.White);

        // - ボタン
        UiHelper.DrawButton(sb, _ctx, _minusBtns[idx], "<", _minusBtns[idx].Contains(pt));

        // 10ブロックバー
        int blockW = (BarW - 9 * BlockGap) / 10;
        // Blocks with an index below the volume are green, so a value of 7 lights blocks 0 to 6
        // and leaves 7 to 9 dark.
        for (int i = 0; i < 10; i++)
        {
            int bx    = barLeft + i * (blockW + BlockGap);
            Color col = i < value ? new Color(80, 180, 80) : new Color(60, 60, 80);
            sb.Draw(_ctx.Pixel, new Rectangle(bx, rowY, blockW, BarH), col);
        }

        // + ボタン
        UiHelper.DrawButton(sb, _ctx, _plusBtns[idx], ">", _plusBtns[idx].Contains(pt));

        // 数値（+ボタンの右側）
        string valStr = value.ToString();
        Vector2 vsz   = _ctx.MeasureString(valStr);
        // The number is drawn 8 px right of the plus button, centred on the bar like the label.
        _ctx.DrawString(sb, valStr,
            new Vector2(_plusBtns[idx].Right + 8, rowY + (BarH - vsz.Y) / 2),
            Color.White);
    }

    private void DrawOptionBtn(SpriteBatch sb, Rectangle rect, string text, bool selected, bool hover)
    {
        // Selected colouring takes priority over hover, so the current choice stays green under
        // the cursor.
        Color bg    = selected ? new Color(80, 160, 80)
                    : hover    ? new Color(70,  70, 100)
                    :            new Color(40,  40,  60);
        Color border = selected ? Color.LightGreen : new Color(100, 100, 140);

        sb.Draw(_ctx.Pixel, rect, bg);
        UiHelper.DrawBorder(sb, _ctx.Pixel, rect, border);

        Vector2 textSize = _ctx.MeasureString(text);
        // Text wider than the button minus 8 px is shrunk to fit: 200-px text in a 160-px button
        // gets scale 152 / 200 = 0.76.
        float   scale    = textSize.X > rect.Width - 8 ? (rect.Width - 8) / textSize.X : 1f;
        Vector2 sz       = textSize * scale;
        Vector2 pos      = new Vector2(
            rect.X + (rect.Width  - sz.X) / 2f,
            rect.Y + (rect.Height - sz.Y) / 2f);
        // MeasureString already applied FontScale, so drawing at scale times FontScale gives the
        // measured size and the text is centred; DrawCenteredText does the same.
        sb.DrawString(_ctx.Font, text, pos, Color.White, 0f, Vector2.Zero, scale * GameContext.FontScale, SpriteEffects.None, 0f);
    }

    private void DrawCenteredText(SpriteBatch sb, string text, float y, Color color, float scale = 1f)
    {
        // The measured size and the drawing both take the caller's factor on top of FontScale, so
        // the text is centred at any scale.
        Vector2 sz  = _ctx.MeasureString(text) * scale;
        // The text is centred horizontally on _cx, while y is its top edge rather than its centre.
        Vector2 pos = new Vector2(_cx - sz.X / 2f, y);
        sb.DrawString(_ctx.Font, text, pos, color, 0f, Vector2.Zero, scale * GameContext.FontScale, SpriteEffects.None, 0f);
    }
}
