/*
 * One stage's settings: id, level, grid size, puzzle and reward image paths, music path and clear
 * conditions; nested objects start non-null.
 */
namespace SlidePuzzleMaker.Core.Models;
public class StageData
{
    public string Id { get; set; } = string.Empty;

    public int Level { get; set; }

    public GridSize Grid { get; set; } = new();

    public string PuzzleImagePath { get; set; } = string.Empty;

    public string RewardImagePath { get; set; } = string.Empty;

    public string BgmPath { get; set; } = string.Empty;

    public ClearConditions ClearConditions { get; set; } = new();
}
