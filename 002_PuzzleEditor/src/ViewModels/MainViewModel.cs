/*
 * Drives the editor's main window. It holds the open project folder, the ordered stage list and
 * the global settings, and it exposes the commands that create, open, save, edit and build a
 * project. Opening or creating a project sets ProjectFolder, resets the stage and settings state,
 * and records the folder through RecentProjectsService. Three pieces of state decide which panel
 * shows: the folder, the selected stage and the global-settings flag, so every change to them is
 * followed by RefreshPanelVisibility. Save and the four build commands each write stages.json and
 * settings.json into the folder first, and the builds then pass the folder to GameBuildService.
 */
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Microsoft.Win32;
using PuzzleEditor.Services;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// メインウィンドウの ViewModel
/// </summary>
public class MainViewModel : ViewModelBase
{
    /// <summary>
    /// An empty string means no project is open; HasProject and WindowTitle read this field
    /// directly.
    /// </summary>
    private string _projectFolder = string.Empty;
    private StageViewModel? _selectedStage;
    /// <summary>
    /// True while the global settings panel is shown; together with _selectedStage it decides which
    /// of the three panels is visible.
    /// </summary>
    private bool _isGlobalSettingsMode;
    private GlobalSettingsViewModel _globalSettings = new();

    /// <summary>
    /// Recomputed only when RefreshRecentProjects raises its change notification.
    /// </summary>
    public bool HasRecentProjects => RecentProjects.Count > 0;

    // ---------- プロパティ ----------

    /// <summary>開いているプロジェクトフォルダ</summary>
    public string ProjectFolder
    {
        get => _projectFolder;
        private set
        {
            SetProperty(ref _projectFolder, value);
            // HasProject, WindowTitle and the panel visibilities depend on the folder, so they are
            // re-notified on every assignment, even when SetProperty finds the value unchanged.
            OnPropertyChanged(nameof(HasProject));
            OnPropertyChanged(nameof(WindowTitle));
            RefreshPanelVisibility();
        }
    }

    /// <summary>プロジェクトが開いているか</summary>
    public bool HasProject => !string.IsNullOrEmpty(_projectFolder);

    /// <summary>ウィンドウタイトル</summary>
    public string WindowTitle =>
        HasProject ? $"PuzzleEditor — {Path.GetFileName(_projectFolder)}" : "PuzzleEditor";

    /// <summary>ステージ一覧</summary>
    public ObservableCollection<StageViewModel> Stages { get; } = new();

    /// <summary>直近のプロジェクト一覧</summary>
    public ObservableCollection<RecentProjectEntry> RecentProjects { get; } = new();

    /// <summary>現在選択中のステージ（null = 未選択）</summary>
    public StageViewModel? SelectedStage
    {
        get => _selectedStage;
        set
        {
            SetProperty(ref _selectedStage, value);
            // Choosing a stage leaves global settings mode; assigning null leaves the mode as it
            // was.
            if (value is not null)
                _isGlobalSettingsMode = false;
            RefreshPanelVisibility();
        }
    }

    /// <summary>グローバル設定</summary>
    public GlobalSettingsViewModel GlobalSettings
    {
        get => _globalSettings;
        private set => SetProperty(ref _globalSettings, value);
    }

    /// <summary>ステージ編集パネルの表示制御</summary>
    public Visibility StageEditVisibility =>
        (_isGlobalSettingsMode || _selectedStage is null) ? Visibility.Collapsed : Visibility.Visible;

    /// <summary>グローバル設定パネルの表示制御</summary>
    public Visibility GlobalSettingsVisibility =>
        _isGlobalSettingsMode ? Visibility.Visible : Visibility.Collapsed;

    /// <summary>空状態パネルの表示制御</summary>
    public Visibility EmptyPanelVisibility =>
        HasProject && (_isGlobalSettingsMode || _selectedStage is not null)
            ? Visibility.Collapsed
            : Visibility.Visible;

    // ---------- コマンド ----------
    public ICommand NewProjectCommand { get; }
    public ICommand OpenProjectCommand { get; }
    public ICommand SaveCommand { get; }
    public ICommand AddStageCommand { get; }
    public ICommand DeleteStageCommand { get; }
    public ICommand ShowGlobalSettingsCommand { get; }
    public ICommand BuildGameCommand { get; }
    public ICommand BuildWebGameCommand { get; }
    public ICommand BuildAndRunWindowsCommand { get; }
    public ICommand BuildAndRunWebCommand { get; }

    // ---------- コンストラクタ ----------
    public MainViewModel()
    {
        // RelayCommand hooks RequerySuggested, so WPF re-evaluates these predicates. Save, Add,
        // Global Settings and the builds enable once ProjectFolder is non-empty, and Delete
        // enables only while a stage is selected.
        NewProjectCommand = new RelayCommand(NewProject);
        OpenProjectCommand = new RelayCommand(OpenProject);
        SaveCommand = new RelayCommand(Save, () => HasProject);
        AddStageCommand = new RelayCommand(AddStage, () => HasProject);
        DeleteStageCommand = new RelayCommand(DeleteStage, () => _selectedStage is not null);
        ShowGlobalSettingsCommand = new RelayCommand(ShowGlobalSettings, () => HasProject);
        BuildGameCommand = new RelayCommand(BuildGame, () => HasProject);
        BuildWebGameCommand = new RelayCommand(BuildWebGame, () => HasProject);
        BuildAndRunWindowsCommand = new RelayCommand(BuildAndRunWindows, () => HasProject);
        BuildAndRunWebCommand = new RelayCommand(BuildAndRunWeb, () => HasProject);
        // Fills the recent list at start-up, before any project is open.
        RefreshRecentProjects();
    }

    // ---------- 直近プロジェクト管理 ----------

    private void RefreshRecentProjects()
    {
        RecentProjects.Clear();
        // Stored paths whose folder no longer exists are skipped. Each entry gets OpenRecent as
        // its callback, to be called with its own path.
        foreach (var path in RecentProjectsService.Load().Where(Directory.Exists))
            RecentProjects.Add(new RecentProjectEntry(path, OpenRecent));
        OnPropertyChanged(nameof(HasRecentProjects));
    }

    private void OpenRecent(string folderPath)
    {
        // The folder can disappear after the list was built, so it is checked again here; the
        // refresh then drops it from the displayed list.
        if (!Directory.Exists(folderPath))
        {
            MessageBox.Show($"プロジェクトフォルダが見つかりません:\n{folderPath}",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
            RefreshRecentProjects();
            return;
        }
        // ProjectFolder must be set before LoadProject, which reads stages.json and settings.json
        // from it.
        ProjectFolder = folderPath;
        LoadProject();
        RecentProjectsService.Add(ProjectFolder);
        RefreshRecentProjects();
    }

    // ---------- パネル表示制御 ----------

    /// <summary>パネル表示バインディングの再通知（内部プロパティ変更後に呼び出す）</summary>
    private void RefreshPanelVisibility()
    {
        OnPropertyChanged(nameof(StageEditVisibility));
        OnPropertyChanged(nameof(GlobalSettingsVisibility));
        OnPropertyChanged(nameof(EmptyPanelVisibility));
    }

    /// <summary>ステージを指定位置に移動してレベルを振り直す</summary>
    public void MoveStage(int fromIndex, int toIndex)
    {
        // Out-of-range indices are ignored. With stages A, B, C, MoveStage(2, 0) gives C, A, B,
        // and renumbering sets their levels to 1, 2, 3.
        if (fromIndex < 0 || toIndex < 0 || fromIndex >= Stages.Count || toIndex >= Stages.Count) return;
        Stages.Move(fromIndex, toIndex);
        RenumberStages();
    }

    private void RenumberStages()
    {
        // Levels always become 1 to Count in list order, overwriting the levels that were loaded.
        for (var i = 0; i < Stages.Count; i++)
            Stages[i].Level = i + 1;
    }

    // ---------- プロジェクト操作 ----------

    private void NewProject()
    {
        var dialog = new SaveFileDialog
        {
            Title = "プロジェクト名を入力し、作成先フォルダを選択してください",
            FileName = "MyPuzzle",
            DefaultExt = ".spproject",
            Filter = "Slide Puzzle Project (*.spproject)|*.spproject"
        };
        if (dialog.ShowDialog() != true) return;

        var projectName = Path.GetFileNameWithoutExtension(dialog.FileName);
        var parentFolder = Path.GetDirectoryName(dialog.FileName)!;
        // The dialog supplies only a name and a parent folder. Choosing Games\MyPuzzle.spproject
        // yields the folder Games\MyPuzzle, and the project file inside it is always named
        // project.spproject.
        ProjectFolder = Path.Combine(parentFolder, projectName);

        Stages.Clear();
        GlobalSettings = new GlobalSettingsViewModel();
        // The fields are reset directly rather than through SelectedStage, so the panels are
        // re-notified explicitly.
        _selectedStage = null;
        _isGlobalSettingsMode = false;
        RefreshPanelVisibility();

        // CreateDirectory also creates ProjectFolder and the images folder as needed, and it does
        // nothing for directories that already exist.
        Directory.CreateDirectory(Path.Combine(ProjectFolder, "images", "puzzle"));
        Directory.CreateDirectory(Path.Combine(ProjectFolder, "images", "reward"));
        Directory.CreateDirectory(Path.Combine(ProjectFolder, "audio"));
        // stages.json and settings.json are not created here; they only appear after the first
        // save or build.
        File.WriteAllText(Path.Combine(ProjectFolder, "project.spproject"), "{\"Version\":1}");
        RecentProjectsService.Add(ProjectFolder);
        RefreshRecentProjects();
    }

    private void OpenProject()
    {
        var dialog = new OpenFileDialog
        {
            Title = "プロジェクトファイルを選択してください",
            DefaultExt = ".spproject",
            Filter = "Slide Puzzle Project (*.spproject)|*.spproject"
        };
        if (dialog.ShowDialog() != true) return;

        // The project folder is the directory that holds the chosen file; the file's own name and
        // content are not read.
        ProjectFolder = Path.GetDirectoryName(dialog.FileName)!;
        LoadProject();
        RecentProjectsService.Add(ProjectFolder);
        RefreshRecentProjects();
    }

    private void LoadProject()
    {
        Stages.Clear();
        // The selection is cleared before the list is refilled, so the stage panel never points at
        // a stage that has left the list.
        _selectedStage = null;
        _isGlobalSettingsMode = false;
        RefreshPanelVisibility();

        // ステージ読み込み
        var stagesPath = Path.Combine(ProjectFolder, "stages.json");
        // A missing stages.json, or one that deserializes to null, leaves the project with no
        // stages.
        if (File.Exists(stagesPath))
        {
            var json = File.ReadAllText(stagesPath);
            var stagesFile = StagesSerializer.Deserialize(json);
            if (stagesFile is not null)
            {
                // Stages are added in ascending Level order, and their stored levels are kept
                // without renumbering.
                foreach (var stage in stagesFile.Stages.OrderBy(s => s.Level))
                    Stages.Add(new StageViewModel(stage));
            }
        }

        // グローバル設定読み込み
        var settingsPath = Path.Combine(ProjectFolder, "settings.json");
        // Missing settings, or settings that deserialize to null, fall back to defaults.
        GlobalSettings = File.Exists(settingsPath)
            ? new GlobalSettingsViewModel(GlobalSettingsSerializer.Deserialize(File.ReadAllText(settingsPath)) ?? new GlobalSettings())
            : new GlobalSettingsViewModel();

        // A loaded project opens on the global settings panel with no stage selected.
        ShowGlobalSettings();
    }

    private void Save()
    {
        // The stage order on disk is the list order.
        var stagesFile = new StagesFile
        {
            Stages = Stages.Select(vm => vm.ToStageData()).ToList()
        };

        File.WriteAllText(
            Path.Combine(ProjectFolder, "stages.json"),
            StagesSerializer.Serialize(stagesFile));

        File.WriteAllText(
            Path.Combine(ProjectFolder, "settings.json"),
            GlobalSettingsSerializer.Serialize(GlobalSettings.ToModel()));

        MessageBox.Show("保存しました。", "保存完了", MessageBoxButton.OK, MessageBoxImage.Information);
    }

    private void AddStage()
    {
        // Adding is refused once one stage exists, so this command can create only a level-1
        // stage.
        if (Stages.Count >= 1)
        {
            MessageBox.Show("Trial版はステージ1つまでです。", "Trial版制限", MessageBoxButton.OK, MessageBoxImage.Information);
            return;
        }
        var vm = StageViewModel.CreateNew(Stages.Count + 1);
        Stages.Add(vm);
        // Selecting through the property leaves global settings mode and shows the new stage's
        // editor.
        SelectedStage = vm;
    }

    private void DeleteStage()
    {
        if (_selectedStage is null) return;

        var result = MessageBox.Show(
            $"Stage {_selectedStage.Level} を削除しますか？",
            "削除確認",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning);

        if (result != MessageBoxResult.Yes) return;

        // With three stages, deleting index 2 selects the new last item at index 1. Deleting index
        // 0 selects the stage that moved into index 0. The levels are renumbered after the
        // selection changes.
        var index = Stages.IndexOf(_selectedStage);
        Stages.RemoveAt(index);

        SelectedStage = Stages.Count > 0 ? Stages[Math.Min(index, Stages.Count - 1)] : null;

        // レベルを振り直す
        RenumberStages();
    }

    private void ShowGlobalSettings()
    {
        _isGlobalSettingsMode = true;
        // The field is cleared directly to bypass the SelectedStage setter, and the change is then
        // raised by hand so the bound list drops its selection.
        _selectedStage = null;
        OnPropertyChanged(nameof(SelectedStage));
        RefreshPanelVisibility();
    }

    /// <summary>
    /// Writes both JSON files just as Save does, but shows no message, and then runs the web build.
    /// </summary>
    private void BuildWebGame()
    {
        var stagesFile = new StagesFile
        {
            Stages = Stages.Select(vm => vm.ToStageData()).ToList()
        };
        File.WriteAllText(Path.Combine(ProjectFolder, "stages.json"), StagesSerializer.Serialize(stagesFile));
        File.WriteAllText(Path.Combine(ProjectFolder, "settings.json"), GlobalSettingsSerializer.Serialize(GlobalSettings.ToModel()));

        // Build exceptions are shown in a message box rather than propagated.
        try
        {
            GameBuildService.BuildWeb(ProjectFolder);
            // This path is used only in the completion message.
            var webOutputFolder = Path.Combine(ProjectFolder, "Web");
            MessageBox.Show($"Web版ビルドが完了しました。\n出力先: {webOutputFolder}",
                "ビルド完了", MessageBoxButton.OK, MessageBoxImage.Information);
        }
        catch (Exception ex)
        {
            MessageBox.Show($"ビルド中にエラーが発生しました。\n{ex.Message}",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    private void BuildAndRunWindows()
    {
        var stagesFile = new StagesFile { Stages = Stages.Select(vm => vm.ToStageData()).ToList() };
        File.WriteAllText(Path.Combine(ProjectFolder, "stages.json"), StagesSerializer.Serialize(stagesFile));
        File.WriteAllText(Path.Combine(ProjectFolder, "settings.json"), GlobalSettingsSerializer.Serialize(GlobalSettings.ToModel()));

        // The runtime is looked up in a GameRuntime folder beside the running editor. Without that
        // folder no build is attempted, although the JSON files have already been written.
        var runtimeFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GameRuntime");
        if (!Directory.Exists(runtimeFolder))
        {
            MessageBox.Show("ゲームランタイムが見つかりません。\nエディタを再ビルドしてください。",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
            return;
        }

        try
        {
            GameBuildService.Build(ProjectFolder, runtimeFolder);
            // The game is launched with its own folder as the working directory, so relative paths
            // it uses resolve from there.
            var exePath = Path.Combine(ProjectFolder, "Windows", "SlidePuzzle.exe");
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
            {
                FileName = exePath,
                WorkingDirectory = Path.GetDirectoryName(exePath)!
            });
        }
        catch (Exception ex)
        {
            MessageBox.Show($"ビルドまたは起動に失敗しました。\n{ex.Message}",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    private void BuildAndRunWeb()
    {
        var stagesFile = new StagesFile { Stages = Stages.Select(vm => vm.ToStageData()).ToList() };
        File.WriteAllText(Path.Combine(ProjectFolder, "stages.json"), StagesSerializer.Serialize(stagesFile));
        File.WriteAllText(Path.Combine(ProjectFolder, "settings.json"), GlobalSettingsSerializer.Serialize(GlobalSettings.ToModel()));

        try
        {
            GameBuildService.BuildWeb(ProjectFolder);
            var webIndex = Path.Combine(ProjectFolder, "Web", "index.html");
            // UseShellExecute hands index.html to the shell, which opens it with the default
            // application for that file type.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
            {
                FileName = webIndex,
                UseShellExecute = true
            });
        }
        catch (Exception ex)
        {
            MessageBox.Show($"ビルドまたは起動に失敗しました。\n{ex.Message}",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    /// <summary>
    /// Follows the same write, check and build sequence as BuildAndRunWindows, but reports the
    /// output folder instead of launching the game.
    /// </summary>
    private void BuildGame()
    {
        var stagesFile = new StagesFile
        {
            Stages = Stages.Select(vm => vm.ToStageData()).ToList()
        };
        File.WriteAllText(Path.Combine(ProjectFolder, "stages.json"), StagesSerializer.Serialize(stagesFile));
        File.WriteAllText(Path.Combine(ProjectFolder, "settings.json"), GlobalSettingsSerializer.Serialize(GlobalSettings.ToModel()));

        var runtimeFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GameRuntime");
        if (!Directory.Exists(runtimeFolder))
        {
            MessageBox.Show("ゲームランタイムが見つかりません。\nエディタを再ビルドしてください。",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
            return;
        }

        try
        {
            GameBuildService.Build(ProjectFolder, runtimeFolder);
            var outputFolder = Path.Combine(ProjectFolder, "Windows");
            MessageBox.Show($"ゲームビルドが完了しました。\n出力先: {outputFolder}",
                "ビルド完了", MessageBoxButton.OK, MessageBoxImage.Information);
        }
        catch (Exception ex)
        {
            MessageBox.Show($"ビルド中にエラーが発生しました。\n{ex.Message}",
                "エラー", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }
}
