/*
 * Runs the game loop. Startup loads stages, save data, global settings and user preferences into
 * one shared GameContext. Each frame hands input to the current scene and switches scenes when it
 * sets NextScene. Scenes work in a fixed 1280×720 space: mouse input is divided, and drawing
 * multiplied, by the ratio of the real viewport to that size. A PuzzlePlayScene left for Options
 * is kept aside and restored on return, so a puzzle in progress survives a visit to the options
 * screen. Any other switch builds a fresh scene.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using SlidePuzzleMaker.Core.Serialization;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzle.Scenes;

namespace SlidePuzzle;

public class Game1 : Game
{
    private GraphicsDeviceManager _graphics;
    private SpriteBatch _spriteBatch;
    private GameContext _ctx = null!;
    private IScene _currentScene = null!;

    private MouseState _prevMouse;
    private KeyboardState _prevKb;

    /// <summary>
    /// Holds the puzzle scene only while Options is open over it; null otherwise.
    /// </summary>
    private PuzzlePlayScene? _cachedPuzzlePlay;

    private const int VirtualWidth = 1280;
    private const int VirtualHeight = 720;

    public Game1()
    {
        _graphics = new GraphicsDeviceManager(this);
        _graphics.PreferredBackBufferWidth = VirtualWidth;
        _graphics.PreferredBackBufferHeight = VirtualHeight;
        Content.RootDirectory = "Content";
        IsMouseVisible = true;
    }

    protected override void Initialize()
    {
        var contentPath = Path.Combine(AppContext.BaseDirectory, "Content");
        var prefsPath = Path.Combine(AppContext.BaseDirectory, "userprefs.json");
        _ctx = new GameContext(contentPath, prefsPath);

        var stagesPath = Path.Combine(contentPath, "stages.json");
        if (File.Exists(stagesPath))
        {
            // Loaded synchronously, because Initialize cannot await.
            var stagesFile = StagesSerializer.LoadAsync(stagesPath).GetAwaiter().GetResult();
            if (stagesFile?.Stages != null)
            {
                _ctx.Stages.AddRange(stagesFile.Stages.OrderBy(s => s.Level));
            }
            // After sorting by Level only the first stage is kept: levels 3, 1, 2 leave just level
            // 1.
            if (_ctx.Stages.Count > 1)
            {
                _ctx.Stages.RemoveRange(1, _ctx.Stages.Count - 1);
            }
        }

        var savePath = Path.Combine(AppContext.BaseDirectory, "save.json");
        _ctx.SaveData = SaveDataSerializer.LoadAsync(savePath).GetAwaiter().GetResult();

        var settingsPath = Path.Combine(contentPath, "settings.json");
        if (File.Exists(settingsPath))
        {
            var gs = GlobalSettingsSerializer.Deserialize(File.ReadAllText(settingsPath));
            if (gs != null) _ctx.GlobalSettings = gs;
        }

        if (File.Exists(prefsPath))
        {
            var prefs = UserPreferencesSerializer.Deserialize(File.ReadAllText(prefsPath));
            if (prefs != null) _ctx.UserPreferences = prefs;
        }

        // Handed to the context so scenes can reapply resolution and window mode after changing
        // UserPreferences. It is also called once now to apply the saved preferences.
        _ctx.ApplyDisplaySettings = ApplyDisplaySettings;
        ApplyDisplaySettings();

        _ctx.ApplyPreferencesToLanguage();

        // Typed characters collect in TextInputBuffer. Control characters such as backspace and
        // enter are dropped here.
        Window.TextInput += (_, e) =>
        {
            if (!char.IsControl(e.Character)) _ctx.TextInputBuffer += e.Character;
        };

        var title = string.IsNullOrWhiteSpace(_ctx.GlobalSettings.Title) ? "Slide Puzzle" : _ctx.GlobalSettings.Title;
        title += " (Trial)";
        Window.Title = title;

        // base.Initialize runs LoadContent, so Font, Pixel and the first TitleScene exist after
        // this line. Sound effects and volumes are set up only afterwards.
        base.Initialize();

        var slideSePath = ToAbsoluteAudioPath(_ctx.GlobalSettings.SlideSePath, contentPath);
        var clearSePath = ToAbsoluteAudioPath(_ctx.GlobalSettings.ClearSePath, contentPath);
        // A missing effect file arrives as an empty path and leaves that effect silent.
        _ctx.Audio.LoadEffects(slideSePath, clearSePath);
        _ctx.ApplyPreferencesToAudio();
    }

    protected override void LoadContent()
    {
        _spriteBatch = new SpriteBatch(GraphicsDevice);
        _ctx.Font = Content.Load<SpriteFont>("Fonts/DefaultFont");
        _ctx.CreatePixel(GraphicsDevice);
        _currentScene = new TitleScene(_ctx, GraphicsDevice);
    }

    /// <summary>
    /// Maps window pixels to virtual coordinates: at 1920×1080 the scale is 1.5, so a click at
    /// (960, 540) becomes (640, 360). A zero-sized viewport leaves coordinates unchanged.
    /// </summary>
    private MouseState TransformMouse(MouseState mouse)
    {
        float scaleX = (float)GraphicsDevice.Viewport.Width / VirtualWidth;
        float scaleY = (float)GraphicsDevice.Viewport.Height / VirtualHeight;
        int mx = scaleX > 0 ? (int)(mouse.X / scaleX) : mouse.X;
        int my = scaleY > 0 ? (int)(mouse.Y / scaleY) : mouse.Y;
        return new MouseState(
            mx, my, mouse.ScrollWheelValue,
            mouse.LeftButton, mouse.MiddleButton, mouse.RightButton,
            mouse.XButton1, mouse.XButton2);
    }

    protected override void Update(GameTime gameTime)
    {
        var rawMouse = Mouse.GetState();
        var kb = Keyboard.GetState();

        var virtMouse = TransformMouse(rawMouse);
        // The stored previous state is raw and is mapped again with the current viewport. Both
        // states therefore share one scale, even right after a resolution change.
        var virtPrevMouse = TransformMouse(_prevMouse);

        _ctx.VirtualMousePoint = new Point(virtMouse.X, virtMouse.Y);

        _currentScene.Update(gameTime, virtMouse, virtPrevMouse, kb, _prevKb);

        // The scene switch below still runs in this frame after Exit is called.
        if (_ctx.ExitRequested)
        {
            Exit();
        }

        if (_currentScene.NextScene is not null)
        {
            var target = _currentScene.NextScene.Value;
            var left = _currentScene;

            // Leaving a puzzle for Options caches the puzzle and tells Options to return to
            // PuzzlePlay.
            if (_currentScene is PuzzlePlayScene puzzlePlay && target == SceneEnum.Options)
            {
                _cachedPuzzlePlay = puzzlePlay;
                _currentScene = new OptionsScene(_ctx, SceneEnum.PuzzlePlay);
            }
            else if (target == SceneEnum.PuzzlePlay && _cachedPuzzlePlay is not null)
            {
                // The cached scene still reports Options as its NextScene from when it was left.
                // This clears it before the scene resumes.
                _cachedPuzzlePlay.ClearNextScene();
                _currentScene = _cachedPuzzlePlay;
                _cachedPuzzlePlay = null;
            }
            else
            {
                // Any other switch drops a cached puzzle, for example Options to Title, so it is
                // disposed here.
                _cachedPuzzlePlay?.Dispose();
                _cachedPuzzlePlay = null;
                _currentScene = CreateScene(target);
            }
            // A scene left for good releases its textures; the cached puzzle keeps its own.
            if (left != _cachedPuzzlePlay) (left as IDisposable)?.Dispose();
        }

        // This frame's states become the previous states that scenes compare against to detect
        // presses.
        _prevMouse = rawMouse;
        _prevKb = kb;
        base.Update(gameTime);
    }

    protected override void Draw(GameTime gameTime)
    {
        GraphicsDevice.Clear(new Color(30, 30, 40));
        float scaleX = (float)GraphicsDevice.Viewport.Width / VirtualWidth;
        float scaleY = (float)GraphicsDevice.Viewport.Height / VirtualHeight;
        // Scenes draw in 1280×720 coordinates, and this matrix stretches them to the back buffer;
        // at 1920×1080 both scales are 1.5.
        _spriteBatch.Begin(transformMatrix: Matrix.CreateScale(scaleX, scaleY, 1f));
        _currentScene.Draw(_spriteBatch, GraphicsDevice);
        _spriteBatch.End();
        base.Draw(gameTime);
    }

    protected override void OnExiting(object sender, ExitingEventArgs args)
    {
        // Stops music and deletes any decrypted temp file before the game closes.
        _ctx.Audio.Dispose();
        base.OnExiting(sender, args);
    }

    /// <summary>
    /// Returns an empty path for unset or missing files, and LoadWav treats empty as no sound.
    /// </summary>
    private static string ToAbsoluteAudioPath(string relativePath, string contentPath)
    {
        if (string.IsNullOrEmpty(relativePath)) return "";
        var path = Path.Combine(contentPath, relativePath);
        return File.Exists(path) ? path : "";
    }

    /// <summary>
    /// Options reached this way returns to Title. Any unlisted value falls back to Title.
    /// </summary>
    private IScene CreateScene(SceneEnum scene) => scene switch
    {
        SceneEnum.Title => new TitleScene(_ctx, GraphicsDevice),
        SceneEnum.StageSelect => new StageSelectScene(_ctx, GraphicsDevice),
        SceneEnum.PuzzlePlay => new PuzzlePlayScene(_ctx, GraphicsDevice),
        SceneEnum.Clear => new ClearScene(_ctx, GraphicsDevice),
        SceneEnum.Options => new OptionsScene(_ctx, SceneEnum.Title),
        SceneEnum.Gallery => new GalleryScene(_ctx, GraphicsDevice),
        SceneEnum.License => new LicenseScene(_ctx),
        _ => new TitleScene(_ctx, GraphicsDevice),
    };

    /// <summary>
    /// Only the exact string "1920x1080" selects that size; every other value, including empty,
    /// gives 1280×720. An unknown window mode gives a bordered window. ApplyChanges commits all
    /// three settings at once.
    /// </summary>
    private void ApplyDisplaySettings()
    {
        var prefs = _ctx.UserPreferences;

        if (prefs.Resolution == "1920x1080")
        {
            _graphics.PreferredBackBufferWidth = 1920;
            _graphics.PreferredBackBufferHeight = 1080;
        }
        else
        {
            _graphics.PreferredBackBufferWidth = VirtualWidth;
            _graphics.PreferredBackBufferHeight = VirtualHeight;
        }

        switch (prefs.WindowMode)
        {
            case "Fullscreen":
                _graphics.IsFullScreen = true;
                Window.IsBorderless = false;
                break;
            case "Borderless":
                _graphics.IsFullScreen = false;
                Window.IsBorderless = true;
                break;
            default:
                _graphics.IsFullScreen = false;
                Window.IsBorderless = false;
                break;
        }

        _graphics.ApplyChanges();
    }
}
