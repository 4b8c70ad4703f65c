/*
 * Pairs a stage id string with a cleared flag.
 */
namespace SlidePuzzleMaker.Core.Models;
public class SaveRecord
{
    public string StageId { get; set; } = string.Empty;

    public bool IsCleared { get; set; }
}
