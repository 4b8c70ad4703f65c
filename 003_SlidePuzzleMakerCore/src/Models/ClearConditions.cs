/*
 * Holds a stage's time limit in seconds and its move limit.
 */
namespace SlidePuzzleMaker.Core.Models;
public class ClearConditions
{
    public int TimeLimitSeconds { get; set; }

    public int MaxMoves { get; set; }
}
