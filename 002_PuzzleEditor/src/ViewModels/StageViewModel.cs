/*
 * Holds one stage's editable values as flat, bindable fields. The constructor unpacks a StageData,
 * including its nested grid size and clear conditions, and ToStageData packs the fields back into
 * newly created objects. CreateNew builds a default stage for a given level.
 */
using SlidePuzzleMaker.Core.Models;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// ステージ1件の ViewModel
/// </summary>
public class StageViewModel : ViewModelBase
{
    private string _id;
    private int _level;
    private int _gridColumns;
    private int _gridRows;
    private string? _puzzleImagePath;
    private string? _rewardImagePath;
    private string? _bgmPath;
    private int _timeLimitSeconds;
    private int _maxMoves;

    public StageViewModel(StageData data)
    {
        // data.Grid and data.ClearConditions are dereferenced here, so both must be non-null.
        _id = data.Id;
        _level = data.Level;
        _gridColumns = data.Grid.Columns;
        _gridRows = data.Grid.Rows;
        _puzzleImagePath = data.PuzzleImagePath;
        _rewardImagePath = data.RewardImagePath;
        _bgmPath = data.BgmPath;
        _timeLimitSeconds = data.ClearConditions.TimeLimitSeconds;
        _maxMoves = data.ClearConditions.MaxMoves;
    }

    /// <summary>新規ステージを作成する</summary>
    public static StageViewModel CreateNew(int level)
    {
        // The id is a new GUID formatted as 32 hex digits with no hyphens ("N"). The grid starts
        // at 3 by 3, and the other values keep StageData's defaults.
        return new StageViewModel(new StageData
        {
            Id = Guid.NewGuid().ToString("N"),
            Level = level,
            Grid = new GridSize { Columns = 3, Rows = 3 }
        });
    }

    // ---------- プロパティ ----------
    public string Id { get => _id; set => SetProperty(ref _id, value); }

    public int Level
    {
        get => _level;
        // DisplayName derives from Level, so it is re-notified only when the level actually
        // changes; for example, level 7 shows as "Stage 07".
        set { if (SetProperty(ref _level, value)) OnPropertyChanged(nameof(DisplayName)); }
    }

    public int GridColumns { get => _gridColumns; set => SetProperty(ref _gridColumns, value); }
    public int GridRows { get => _gridRows; set => SetProperty(ref _gridRows, value); }
    public string? PuzzleImagePath { get => _puzzleImagePath; set => SetProperty(ref _puzzleImagePath, value); }
    public string? RewardImagePath { get => _rewardImagePath; set => SetProperty(ref _rewardImagePath, value); }
    public string? BgmPath { get => _bgmPath; set => SetProperty(ref _bgmPath, value); }
    public int TimeLimitSeconds { get => _timeLimitSeconds; set => SetProperty(ref _timeLimitSeconds, value); }
    public int MaxMoves { get => _maxMoves; set => SetProperty(ref _maxMoves, value); }

    /// <summary>ステージ一覧に表示する名前</summary>
    public string DisplayName => $"Stage {Level:D2}";

    /// <summary>StageData モデルに変換して返す</summary>
    public StageData ToStageData() => new()
    {
        Id = _id,
        Level = _level,
        Grid = new GridSize { Columns = _gridColumns, Rows = _gridRows },
        PuzzleImagePath = _puzzleImagePath,
        RewardImagePath = _rewardImagePath,
        BgmPath = _bgmPath,
        ClearConditions = new ClearConditions
        {
            TimeLimitSeconds = _timeLimitSeconds,
            MaxMoves = _maxMoves
        }
    };
}
