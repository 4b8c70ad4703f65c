using PuzzleEditor.Services;
using PuzzleEditor.ViewModels;
using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;
using Xunit;

namespace SlidePuzzle.Tests;

public class EditorTests : IDisposable
{
    private readonly TempDir _dir = new();

    public void Dispose() => _dir.Dispose();

    /// <summary>A project as the editor saves it: stages.json, settings.json and the files they name.</summary>
    private string Project(StageData stage, GlobalSettings settings)
    {
        var project = Path.Combine(_dir.Path, "MyPuzzle");
        Directory.CreateDirectory(project);
        File.WriteAllText(Path.Combine(project, "stages.json"), StagesSerializer.Serialize(new StagesFile { Stages = { stage } }));
        File.WriteAllText(Path.Combine(project, "settings.json"), GlobalSettingsSerializer.Serialize(settings));
        return project;
    }

    [Fact]
    public void Build_CopiesTheRuntimeEncryptsImagesAndRewritesPaths()
    {
        var stage = TestData.Stage("st1");
        stage.PuzzleImagePath = "images/puzzle/cat.png";
        stage.RewardImagePath = "images/reward/cat.png";
        stage.BgmPath = "audio/missing.ogg";
        var project = Project(stage, new GlobalSettings { TopMenuImagePath = "images/ui/top.png", SlideSePath = "audio/slide.wav" });
        _dir.Write("MyPuzzle/images/puzzle/cat.png", TestData.Png);
        _dir.Write("MyPuzzle/images/reward/cat.png", TestData.Png);
        _dir.Write("MyPuzzle/images/ui/top.png", TestData.Png);
        _dir.Write("MyPuzzle/audio/slide.wav", TestData.Wav());
        _dir.Write("runtime/SlidePuzzle.exe", [1, 2]);
        _dir.Write("runtime/Content/Fonts/DefaultFont.xnb", [3]);
        _dir.Write("MyPuzzle/Windows/stale.txt", [4]);

        GameBuildService.Build(project, Path.Combine(_dir.Path, "runtime"));

        var output = Path.Combine(project, "Windows");
        var content = Path.Combine(output, "Content");
        Assert.True(File.Exists(Path.Combine(output, "SlidePuzzle.exe")));
        Assert.True(File.Exists(Path.Combine(content, "Fonts", "DefaultFont.xnb")));
        Assert.False(File.Exists(Path.Combine(output, "stale.txt")));
        Assert.Equal(TestData.Png, ImageEncryptor.Decrypt(Path.Combine(content, "images", "puzzle", "st1.dat")));
        Assert.Equal(TestData.Png, ImageEncryptor.Decrypt(Path.Combine(content, "images", "reward", "st1.dat")));
        Assert.Equal(TestData.Png, ImageEncryptor.Decrypt(Path.Combine(content, "images", "ui", "top.dat")));
        Assert.Equal(TestData.Wav(), File.ReadAllBytes(Path.Combine(content, "audio", "slide.wav")));

        var built = StagesSerializer.Deserialize(File.ReadAllText(Path.Combine(content, "stages.json"))).Stages.Single();
        Assert.Equal(("images/puzzle/st1.dat", "images/reward/st1.dat", "audio/missing.ogg"), (built.PuzzleImagePath, built.RewardImagePath, built.BgmPath));
        var settings = GlobalSettingsSerializer.Deserialize(File.ReadAllText(Path.Combine(content, "settings.json")));
        Assert.Equal(("images/ui/top.dat", "audio/slide.wav"), (settings.TopMenuImagePath, settings.SlideSePath));
    }

    [Fact]
    public void BuildWeb_WritesThePageTheScriptAndDecryptedImages()
    {
        var stage = TestData.Stage("st1");
        stage.PuzzleImagePath = "images/puzzle/cat.dat";
        var project = Project(stage, new GlobalSettings { Title = "Web Puzzle" });
        var source = _dir.Write("cat.png", TestData.Png);
        Directory.CreateDirectory(Path.Combine(project, "images", "puzzle"));
        ImageEncryptor.Encrypt(source, Path.Combine(project, "images", "puzzle", "cat.dat"));

        GameBuildService.BuildWeb(project);

        var web = Path.Combine(project, "Web");
        Assert.Contains("<script src=\"game.js\">", File.ReadAllText(Path.Combine(web, "index.html")));
        var js = File.ReadAllText(Path.Combine(web, "game.js"));
        Assert.Contains("\"Title\": \"Web Puzzle\"", js);
        Assert.Contains("\"PuzzleImagePath\": \"images/puzzle/st1.png\"", js);
        Assert.DoesNotContain("__STAGES__", js);
        Assert.Equal(TestData.Png, File.ReadAllBytes(Path.Combine(web, "Content", "images", "puzzle", "st1.png")));
    }

    [Fact]
    public void RecentProjects_NewestFirstWithoutRepeatsAndAtMostTen()
    {
        // The list lives under the user's local data folder; point that at the test folder.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _dir.Path);
        for (int i = 0; i < 12; i++) RecentProjectsService.Add("/projects/p" + i);
        RecentProjectsService.Add("/projects/p5");

        var list = RecentProjectsService.Load();
        Assert.Equal(10, list.Count);
        Assert.Equal(["/projects/p5", "/projects/p11", "/projects/p10"], list.Take(3));
        Assert.Single(list, p => p == "/projects/p5");
        Assert.True(File.Exists(Path.Combine(_dir.Path, "PuzzleEditor", "recent.json")));
    }

    [Fact]
    public void ViewModels_KeepEveryFieldFromModelAndBack()
    {
        var stage = TestData.Stage("st1", timeLimit: 60, maxMoves: 30);
        stage.Level = 2;
        stage.Grid = new GridSize { Columns = 4, Rows = 5 };
        stage.PuzzleImagePath = "p.png"; stage.RewardImagePath = "r.png"; stage.BgmPath = "b.ogg";
        var vm = new StageViewModel(stage);
        Assert.Equal("Stage 02", vm.DisplayName);
        Assert.Equal(StagesSerializer.Serialize(new StagesFile { Stages = { stage } }),
                     StagesSerializer.Serialize(new StagesFile { Stages = { vm.ToStageData() } }));

        var settings = TestData.FullSettings();
        Assert.Equal(GlobalSettingsSerializer.Serialize(settings),
                     GlobalSettingsSerializer.Serialize(new GlobalSettingsViewModel(settings).ToModel()));
        Assert.Equal(GlobalSettingsSerializer.Serialize(new GlobalSettings()),
                     GlobalSettingsSerializer.Serialize(new GlobalSettingsViewModel().ToModel()));
    }
}
