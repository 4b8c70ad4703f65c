/*
 * Column and row counts of a puzzle grid, both starting at zero.
 */
namespace SlidePuzzleMaker.Core.Models;
public class GridSize
{
    public int Columns { get; set; }

    public int Rows { get; set; }
}
