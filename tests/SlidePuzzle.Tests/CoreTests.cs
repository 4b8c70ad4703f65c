using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;
using Xunit;

namespace SlidePuzzle.Tests;

public class CoreTests
{
    [Fact]
    public void StagesSerializer_RoundTripKeepsEveryField()
    {
        var file = new StagesFile { Stages = { TestData.Stage("a", timeLimit: 90, maxMoves: 40) } };
        file.Stages[0].PuzzleImagePath = "images/puzzle/a.png";
        file.Stages[0].RewardImagePath = "images/reward/a.png";
        file.Stages[0].BgmPath = "audio/a.ogg";

        var back = StagesSerializer.Deserialize(StagesSerializer.Serialize(file)).Stages.Single();

        Assert.Equal(("a", 1, 3, 3), (back.Id, back.Level, back.Grid.Columns, back.Grid.Rows));
        Assert.Equal(("images/puzzle/a.png", "images/reward/a.png", "audio/a.ogg"), (back.PuzzleImagePath, back.RewardImagePath, back.BgmPath));
        Assert.Equal((90, 40), (back.ClearConditions.TimeLimitSeconds, back.ClearConditions.MaxMoves));
    }

    [Fact]
    public void GlobalSettingsSerializer_RoundTripKeepsEveryField()
    {
        var settings = TestData.FullSettings();
        var back = GlobalSettingsSerializer.Deserialize(GlobalSettingsSerializer.Serialize(settings));
        Assert.Equal(GlobalSettingsSerializer.Serialize(settings), GlobalSettingsSerializer.Serialize(back));
        Assert.Equal("Ja", back.DefaultLanguage);
    }

    [Fact]
    public async Task SaveDataSerializer_RoundTripsAndAMissingFileGivesAnEmptySave()
    {
        using var dir = new TempDir();
        var path = Path.Combine(dir.Path, "save.json");
        Assert.Empty((await SaveDataSerializer.LoadAsync(path)).Records);

        await SaveDataSerializer.SaveAsync(new SaveFile { Records = { new SaveRecord { StageId = "a", IsCleared = true } } }, path);
        var back = (await SaveDataSerializer.LoadAsync(path)).Records.Single();
        Assert.Equal(("a", true), (back.StageId, back.IsCleared));
    }

    [Fact]
    public async Task UserPreferencesSerializer_RoundTripsAndBadJsonGivesDefaults()
    {
        using var dir = new TempDir();
        var path = Path.Combine(dir.Path, "userprefs.json");
        await UserPreferencesSerializer.SaveAsync(new UserPreferences { MasterVolume = 3, Language = "Ja", Resolution = "1920x1080", WindowMode = "Borderless", GalleryUnlocked = true }, path);
        var back = UserPreferencesSerializer.Deserialize(File.ReadAllText(path));
        Assert.Equal((3, "Ja", "1920x1080", "Borderless", true), (back.MasterVolume, back.Language, back.Resolution, back.WindowMode, back.GalleryUnlocked));

        var defaults = UserPreferencesSerializer.Deserialize("{ not json");
        Assert.Equal((10, "", "1280x720", "Windowed", false), (defaults.MasterVolume, defaults.Language, defaults.Resolution, defaults.WindowMode, defaults.GalleryUnlocked));
    }

    [Fact]
    public void ImageEncryptor_DecryptGivesTheOriginalBytesBack()
    {
        using var dir = new TempDir();
        var plain = dir.Write("image.png", TestData.Png);
        var dat = Path.Combine(dir.Path, "image.dat");
        ImageEncryptor.Encrypt(plain, dat);

        Assert.NotEqual(TestData.Png, File.ReadAllBytes(dat).Skip(16).ToArray());
        Assert.Equal(TestData.Png, ImageEncryptor.Decrypt(dat));
    }
}
