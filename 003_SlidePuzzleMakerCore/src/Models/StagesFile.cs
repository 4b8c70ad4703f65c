/*
 * Root of the stages JSON, holding the list of stages in order.
 */
using System.Collections.Generic;
namespace SlidePuzzleMaker.Core.Models;
public class StagesFile
{
    public List<StageData> Stages { get; set; } = new();
}
