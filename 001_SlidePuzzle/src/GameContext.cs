/*
 * Holds the state shared by every scene: the font and a one-pixel texture for drawing, loaded
 * stages, save records, global settings, user preferences and the audio manager. It draws text at
 * a fixed half-size font scale and records stage clears in the save data. It writes save data and
 * preferences to JSON files, swallowing write errors. Changes reach disk only when Save or
 * SavePreferences is called.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;

namespace SlidePuzzle;

public class GameContext
{
    public SpriteFont Font { get; set; } = null!;
    /// <summary>
    /// Set by CreatePixel, which needs an existing GraphicsDevice; null until then.
    /// </summary>
    public Texture2D Pixel { get; private set; } = null!;

    public string ContentPath { get; }
    public List<StageData> Stages { get; } = new();
    public int CurrentStageIndex { get; set; }
    public SaveFile SaveData { get; set; } = new();
    public GlobalSettings GlobalSettings { get; set; } = new();
    public bool ExitRequested { get; set; }
    public Point VirtualMousePoint { get; set; }

    public UserPreferences UserPreferences { get; set; } = new();
    /// <summary>
    /// Stored in UserPreferences, so it persists through SavePreferences rather than Save and
    /// survives DeleteSave.
    /// </summary>
    public bool GalleryUnlocked
    {
        get => UserPreferences.GalleryUnlocked;
        set => UserPreferences.GalleryUnlocked = value;
    }
    public string PrefsPath { get; }

    public AudioManager Audio { get; } = new();

    /// <summary>テキスト入力からキーボードステートではなくイベントで取る用</summary>
    public string TextInputBuffer { get; set; } = "";

    /// <summary>Game1 で設定: 解像度・ウィンドウモード変更時に呼ばれる</summary>
    public Action ApplyDisplaySettings { get; set; } = () => { };

    public GameContext(string contentPath, string prefsPath)
    {
        ContentPath = contentPath;
        PrefsPath = prefsPath;
    }

    /// <summary>
    /// Text is drawn at half the font's native size. MeasureString applies the same factor so that
    /// layout matches DrawString.
    /// </summary>
    public const float FontScale = 0.5f;

    public Vector2 MeasureString(string text) => Font.MeasureString(text) * FontScale;

    public void DrawString(SpriteBatch sb, string text, Vector2 pos, Color color)
        => sb.DrawString(Font, text, pos, color, 0f, Vector2.Zero, FontScale, SpriteEffects.None, 0f);

    /// <summary>
    /// This overload uses scale as given, not multiplied by FontScale, so 0.5f gives normal size.
    /// </summary>
    public void DrawString(SpriteBatch sb, string text, Vector2 pos, Color color, float scale)
        => sb.DrawString(Font, text, pos, color, 0f, Vector2.Zero, scale, SpriteEffects.None, 0f);

    public void CreatePixel(GraphicsDevice gd)
    {
        // A 1×1 white texture, tinted by the draw color, lets rectangles of any size and color be
        // drawn.
        Pixel = new Texture2D(gd, 1, 1);
        Pixel.SetData(new[] { Color.White });
    }

    public string GetAbsolutePath(string relativePath) =>
        Path.Combine(ContentPath, relativePath);

    public bool IsStageCleared(string stageId) =>
        SaveData.Records.Any(r => r.StageId == stageId && r.IsCleared);

    /// <summary>
    /// Adds a record the first time a stage is cleared; a repeated call just sets IsCleared again.
    /// Nothing is written until Save.
    /// </summary>
    public void MarkStageCleared(string stageId)
    {
        var record = SaveData.Records.FirstOrDefault(r => r.StageId == stageId);
        if (record is null)
        {
            record = new SaveRecord { StageId = stageId };
            SaveData.Records.Add(record);
        }
        record.IsCleared = true;
    }

    /// <summary>
    /// False when no stages are loaded, so an empty list never counts as all cleared.
    /// </summary>
    public bool IsAllCleared() => Stages.Count > 0 && Stages.All(s => IsStageCleared(s.Id));

    /// <summary>
    /// The same path Game1 loads save data from.
    /// </summary>
    private static string SavePath => Path.Combine(AppContext.BaseDirectory, "save.json");

    public void Save()
    {
        try
        {
            SaveDataSerializer.SaveAsync(SaveData, SavePath).GetAwaiter().GetResult();
        }
        catch { }
    }

    /// <summary>
    /// Also resets the in-memory data, so the session continues as if no save existed.
    /// </summary>
    public void DeleteSave()
    {
        SaveData = new SaveFile();
        try { File.Delete(SavePath); } catch { }
    }

    public void SavePreferences()
    {
        try
        {
            UserPreferencesSerializer.SaveAsync(UserPreferences, PrefsPath).GetAwaiter().GetResult();
        }
        catch { }
    }

    public void ApplyPreferencesToAudio()
    {
        Audio.MasterVolume = UserPreferences.MasterVolume;
        Audio.BgmVolume = UserPreferences.BgmVolume;
        Audio.SeVolume = UserPreferences.SeVolume;
    }

    public void ApplyLanguage(string language)
    {
        // Any value other than "Ja" selects English.
        Localizer.Language = language == "Ja" ? LanguageEnum.Ja : LanguageEnum.En;
    }

    /// <summary>
    /// The user's choice wins. If it is empty the global default is used, and if that is null,
    /// "En".
    /// </summary>
    public void ApplyPreferencesToLanguage()
    {
        var lang = string.IsNullOrEmpty(UserPreferences.Language)
            ? GlobalSettings.DefaultLanguage
            : UserPreferences.Language;
        ApplyLanguage(lang ?? "En");
    }
}
