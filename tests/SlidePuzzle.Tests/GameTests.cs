using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Media;
using SlidePuzzle.Scenes;
using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;
using Xunit;
using static SlidePuzzle.Tests.Input;

namespace SlidePuzzle.Tests;

/// <summary>
/// The scenes as Game1 creates them, on a context holding the one stage the trial keeps. No image
/// path is set, so no GraphicsDevice is needed.
/// </summary>
public class GameTests : IDisposable
{
    private readonly TempDir _dir = new();
    private readonly GameContext _ctx;

    public GameTests()
    {
        Localizer.Language = LanguageEnum.En;
        _ctx = new GameContext(Path.Combine(_dir.Path, "Content"), Path.Combine(_dir.Path, "userprefs.json"));
        _ctx.Stages.Add(TestData.Stage("s1"));
    }

    public void Dispose()
    {
        _ctx.Audio.Dispose();
        _dir.Dispose();
    }

    private UserPreferences SavedPreferences() => UserPreferencesSerializer.Deserialize(File.ReadAllText(_ctx.PrefsPath));

    [Fact]
    public void Title_ButtonsChooseTheNextSceneAndExitAsksFirst()
    {
        (int X, int Y) start = (640, 270), gallery = (640, 345), options = (640, 420), exit = (640, 495), yes = (560, 360), no = (720, 360);
        foreach (var (button, scene) in new[] { (start, SceneEnum.StageSelect), (gallery, SceneEnum.Gallery), (options, SceneEnum.Options) })
        {
            var title = new TitleScene(_ctx, null!);
            Click(title, button.X, button.Y);
            Assert.Equal(scene, title.NextScene);
        }

        var t = new TitleScene(_ctx, null!);
        Click(t, exit.X, exit.Y);
        Click(t, start.X, start.Y);
        Assert.Null(t.NextScene);
        Click(t, no.X, no.Y);
        Assert.False(_ctx.ExitRequested);
        Click(t, start.X, start.Y);
        Assert.Equal(SceneEnum.StageSelect, t.NextScene);

        t = new TitleScene(_ctx, null!);
        Click(t, exit.X, exit.Y);
        Click(t, yes.X, yes.Y);
        Assert.True(_ctx.ExitRequested);
    }

    [Fact]
    public void StageSelect_CellStartsTheStageAndBackGoesToTitle()
    {
        _ctx.CurrentStageIndex = -1;
        var select = new StageSelectScene(_ctx, null!);
        Click(select, 250, 140);
        Assert.Equal((0, SceneEnum.PuzzlePlay), (_ctx.CurrentStageIndex, select.NextScene));

        select = new StageSelectScene(_ctx, null!);
        Click(select, 400, 140);
        Assert.Null(select.NextScene);
        Click(select, 1190, 34);
        Assert.Equal(SceneEnum.Title, select.NextScene);
    }

    /// <summary>Play on a board two slides from solved: 1 2 3 / 4 5 6 / _ 7 8.</summary>
    private PuzzlePlayScene Play()
    {
        var play = new PuzzlePlayScene(_ctx, null!);
        play.Set("_board", new[,] { { 0, 1, 2 }, { 3, 4, 5 }, { 8, 6, 7 } });
        play.Set("_emptyRow", 2);
        play.Set("_emptyCol", 0);
        return play;
    }

    private static void ClickCell(PuzzlePlayScene play, int row, int col) => Click(play,
        play.Get<int>("_boardLeft") + col * play.Get<int>("_drawTileW") + 10,
        play.Get<int>("_boardTop") + row * play.Get<int>("_drawTileH") + 10);

    [Fact]
    public void Play_StartsShuffledAndOnlyATileBesideTheGapSlides()
    {
        var shuffled = new PuzzlePlayScene(_ctx, null!).Get<int[,]>("_board");
        Assert.Equal(Enumerable.Range(0, 9), shuffled.Cast<int>().Order());

        var play = Play();
        Key(play, Keys.Left);
        Key(play, Keys.Down);
        ClickCell(play, 0, 0);
        Assert.Equal(0, play.Get<int>("_moves"));

        Key(play, Keys.Right);
        Assert.Equal(new[,] { { 0, 1, 2 }, { 3, 4, 5 }, { 6, 8, 7 } }, play.Get<int[,]>("_board"));
        Assert.Equal(1, play.Get<int>("_moves"));
        ClickCell(play, 0, 1);
        Assert.Equal(1, play.Get<int>("_moves"));
        Assert.Null(play.NextScene);
    }

    [Fact]
    public void Play_SolvingRecordsTheClearInTheSaveAndGoesToClear()
    {
        var play = Play();
        Key(play, Keys.Right);
        ClickCell(play, 2, 2);

        Assert.Equal(SceneEnum.Clear, play.NextScene);
        Assert.True(_ctx.IsStageCleared("s1"));
        var saved = SaveDataSerializer.LoadAsync(Path.Combine(AppContext.BaseDirectory, "save.json")).GetAwaiter().GetResult();
        Assert.Contains(saved.Records, r => r.StageId == "s1" && r.IsCleared);
    }

    [Fact]
    public void Play_PauseStopsMovesAndTimeAndOffersOptions()
    {
        var play = Play();
        Key(play, Keys.P);
        Key(play, Keys.Right);
        Assert.Equal((0, 0.0), (play.Get<int>("_moves"), play.Get<double>("_elapsed")));

        Key(play, Keys.P);
        Key(play, Keys.Right);
        Assert.Equal(1, play.Get<int>("_moves"));

        Click(play, 1130, 600);
        Click(play, 640, 372);
        Assert.Equal(SceneEnum.Options, play.NextScene);
        play.ClearNextScene();
        Assert.Null(play.NextScene);
    }

    [Fact]
    public void Play_StageMusicPausedAndLeftPlaysAgainWhenTheStageRestarts()
    {
        _ctx.Stages[0].BgmPath = "theme.ogg";
        _dir.Write("Content/theme.ogg", File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "Data", "silence.ogg")));
        var play = new PuzzlePlayScene(_ctx, null!);
        Key(play, Keys.P);
        Assert.Equal(MediaState.Paused, MediaPlayer.State);
        Click(play, 1130, 650);
        Assert.Equal(SceneEnum.StageSelect, play.NextScene);

        new StageSelectScene(_ctx, null!);
        new PuzzlePlayScene(_ctx, null!);
        Assert.Equal(MediaState.Playing, MediaPlayer.State);
    }

    [Fact]
    public void Play_TimeAndMoveLimitsSendThePlayerBackToStageSelect()
    {
        _ctx.Stages[0] = TestData.Stage("s1", timeLimit: 1);
        var timed = Play();
        Idle(timed);
        Assert.Null(timed.NextScene);
        for (int i = 0; i < 6; i++) Idle(timed);
        Assert.Equal(SceneEnum.StageSelect, timed.NextScene);

        _ctx.Stages[0] = TestData.Stage("s1", maxMoves: 1);
        var limited = Play();
        Key(limited, Keys.Right);
        Assert.Equal(SceneEnum.StageSelect, limited.NextScene);
        Assert.False(_ctx.IsStageCleared("s1"));

        _ctx.Stages[0] = TestData.Stage("s1", maxMoves: 2);
        var solvedOnTheLastMove = Play();
        Key(solvedOnTheLastMove, Keys.Right);
        ClickCell(solvedOnTheLastMove, 2, 2);
        Assert.Equal(SceneEnum.Clear, solvedOnTheLastMove.NextScene);
    }

    [Fact]
    public void Clear_ShowsAllClearOnceEveryStageIsClearedAndGoesBackToStageSelect()
    {
        Assert.False(new ClearScene(_ctx, null!).Get<bool>("_isAllCleared"));

        _ctx.MarkStageCleared("s1");
        var clear = new ClearScene(_ctx, null!);
        Assert.True(clear.Get<bool>("_isAllCleared"));
        Click(clear, 640, 660);
        Assert.Equal(SceneEnum.StageSelect, clear.NextScene);
    }

    [Fact]
    public void Gallery_ListsClearedOrUnlockedStagesAndOpensTheirDetail()
    {
        Assert.Empty(new GalleryScene(_ctx, null!).Get<List<StageData>>("_entries"));
        _ctx.GalleryUnlocked = true;
        Assert.Single(new GalleryScene(_ctx, null!).Get<List<StageData>>("_entries"));
        _ctx.GalleryUnlocked = false;
        _ctx.MarkStageCleared("s1");

        var gallery = new GalleryScene(_ctx, null!);
        Click(gallery, 300, 130);
        Assert.Equal("Detail", gallery.Get<object>("_mode").ToString());
        Click(gallery, 640, 670);
        Assert.Equal("Grid", gallery.Get<object>("_mode").ToString());
        Click(gallery, 1190, 34);
        Assert.Equal(SceneEnum.Title, gallery.NextScene);
    }

    [Fact]
    public void Options_VolumeButtonsStopAtTheEndsAndBackSavesAndReturns()
    {
        var options = new OptionsScene(_ctx, SceneEnum.PuzzlePlay);
        for (int i = 0; i < 11; i++) Click(options, 530, 165);   // Master <
        for (int i = 0; i < 3; i++) Click(options, 735, 213);    // BGM >
        Assert.Equal(0, _ctx.Audio.MasterVolume);
        Assert.Null(options.NextScene);

        Click(options, 840, 660);
        Assert.Equal(SceneEnum.PuzzlePlay, options.NextScene);
        Assert.Equal((0, 10), (SavedPreferences().MasterVolume, SavedPreferences().BgmVolume));
    }

    [Fact]
    public void Options_LanguageIsAppliedAndSavedAtOnce()
    {
        var options = new OptionsScene(_ctx, SceneEnum.Title);
        Click(options, 680, 544);
        Assert.Equal(LanguageEnum.Ja, Localizer.Language);
        Assert.Equal("Ja", SavedPreferences().Language);
        Click(options, 590, 544);
        Assert.Equal(LanguageEnum.En, Localizer.Language);
    }

    [Fact]
    public void Options_GalleryPasswordIsCheckedAndAnUnlockIsSaved()
    {
        _ctx.GlobalSettings.GalleryPassword = "abc";
        var options = new OptionsScene(_ctx, SceneEnum.Title);
        _ctx.TextInputBuffer = "pp";   // typed before the dialog opened
        Click(options, 640, 600);
        _ctx.TextInputBuffer += "abx";
        Idle(options);
        Key(options, Keys.Back);
        Click(options, 560, 420);
        Assert.False(_ctx.GalleryUnlocked);

        _ctx.TextInputBuffer = "c";
        Click(options, 560, 420);
        Assert.True(_ctx.GalleryUnlocked);
        Assert.True(SavedPreferences().GalleryUnlocked);
    }

    [Fact]
    public void Options_DeleteSaveAsksAndEmptiesTheSave()
    {
        _ctx.MarkStageCleared("s1");
        var options = new OptionsScene(_ctx, SceneEnum.Title);
        Click(options, 640, 660);
        Click(options, 720, 360);
        Assert.True(_ctx.IsStageCleared("s1"));

        Click(options, 640, 660);
        Click(options, 560, 360);
        Assert.Empty(_ctx.SaveData.Records);
    }

    [Fact]
    public void License_BackReturnsToOptions()
    {
        var license = new LicenseScene(_ctx);
        Click(license, 640, 660);
        Assert.Equal(SceneEnum.Options, license.NextScene);
    }

    [Fact]
    public void Rules_AllClearLanguageFallbackAndLocalizer()
    {
        Assert.False(new GameContext(_dir.Path, _ctx.PrefsPath).IsAllCleared());

        _ctx.GlobalSettings.DefaultLanguage = "Ja";
        _ctx.ApplyPreferencesToLanguage();
        Assert.Equal(LanguageEnum.Ja, Localizer.Language);
        Assert.Equal("戻る", Localizer.T("Back"));
        Assert.Equal("Stage 01", Localizer.T("Stage 01"));

        _ctx.UserPreferences.Language = "En";
        _ctx.ApplyPreferencesToLanguage();
        Assert.Equal("Back", Localizer.T("Back"));
    }

    [Fact]
    public void Audio_DecryptsADatEffectAndSkipsDataWithoutARiffHeader()
    {
        var wav = _dir.Write("slide.wav", TestData.Wav());
        var dat = Path.Combine(_dir.Path, "slide.dat");
        ImageEncryptor.Encrypt(wav, dat);
        var notWav = _dir.Write("clear.wav", TestData.Png);

        using var audio = new AudioManager();
        audio.LoadEffects(dat, notWav);
        Assert.NotNull(audio.Get<SoundEffect?>("_slideSe"));
        Assert.Null(audio.Get<SoundEffect?>("_clearSe"));
        audio.PlayClear();
    }
}
