/*
 * Shows a fixed list of third-party licenses with a Back button that requests the Options scene on
 * a completed click.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

namespace SlidePuzzle.Scenes;

/// <summary>ライセンス表示画面</summary>
public class LicenseScene : IScene
{
    private readonly GameContext _ctx;
    private SceneEnum? _nextScene;
    private readonly Rectangle _backBtn;

    private const int Vw = 1280, Vh = 720;

    public SceneEnum? NextScene => _nextScene;

    public LicenseScene(GameContext ctx)
    {
        _ctx = ctx;
        // The button spans 550..730, centred on 640, and sits 80 pixels above the bottom edge.
        _backBtn = new Rectangle(Vw / 2 - 90, Vh - 80, 180, 44);
    }

    public void Update(GameTime gameTime, MouseState mouse, MouseState prev,
                       KeyboardState _, KeyboardState __)
    {
        // A click counts when the left button is released after being pressed on the previous
        // frame.
        bool clicked = mouse.LeftButton == ButtonState.Released &&
                       prev.LeftButton  == ButtonState.Pressed;
        if (!clicked) return;

        var pt = new Point(mouse.X, mouse.Y);
        if (_backBtn.Contains(pt))
            _nextScene = SceneEnum.Options;
    }

    private static readonly (string Font, string Copy, string License)[] Licenses =
    [
        ("Noto Sans JP", "© Google / Noto Project", "SIL Open Font License 1.1"),
    ];

    public void Draw(SpriteBatch sb, GraphicsDevice _)
    {
        var vmp = _ctx.VirtualMousePoint;

        // タイトル
        var title = Localizer.T("Licenses");
        var titleSz = _ctx.MeasureString(title);
        _ctx.DrawString(sb, title, new Vector2(Vw / 2 - titleSz.X / 2, 70), Color.White);

        // ライセンス一覧
        for (int i = 0; i < Licenses.Length; i++)
        {
            const float rowSpacing = 80f;
            float y = 180f + i * rowSpacing;
            var (font, copy, license) = Licenses[i];
            _ctx.DrawString(sb, font, new Vector2(200, y), Color.White);
            _ctx.DrawString(sb, copy, new Vector2(220, y + 28), Color.LightGray);
            _ctx.DrawString(sb, license, new Vector2(220, y + 52), new Color(140, 200, 140));
        }

        // 戻るボタン
        UiHelper.DrawButton(sb, _ctx, _backBtn, Localizer.T("Back"), _backBtn.Contains(vmp));
    }
}
