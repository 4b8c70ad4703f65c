/*
 * Root of the save JSON, a list of per-stage clear records.
 */
using System.Collections.Generic;
namespace SlidePuzzleMaker.Core.Models;
public class SaveFile
{
    public List<SaveRecord> Records { get; set; } = new();
}
