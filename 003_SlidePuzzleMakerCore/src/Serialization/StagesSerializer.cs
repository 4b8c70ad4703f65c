/*
 * Converts the stages list to and from indented JSON in memory or through a file; the async file
 * methods wrap the string ones.
 */
using System.Text.Json;
using System.Threading.Tasks;
using SlidePuzzleMaker.Core.Models;
namespace SlidePuzzleMaker.Core.Serialization;
public static class StagesSerializer
{
    public static string Serialize(StagesFile stagesFile) => JsonSerializer.Serialize(stagesFile, SerializerOptions.Json);
    public static StagesFile Deserialize(string json) => JsonSerializer.Deserialize<StagesFile>(json, SerializerOptions.Json)!;
    public static async Task SaveAsync(StagesFile stagesFile, string filePath) { await System.IO.File.WriteAllTextAsync(filePath, Serialize(stagesFile)).ConfigureAwait(false); }
    /// <summary>
    /// Unlike save loading, a missing file throws here, and a JSON literal null yields null.
    /// </summary>
    public static async Task<StagesFile> LoadAsync(string filePath) => Deserialize(await System.IO.File.ReadAllTextAsync(filePath).ConfigureAwait(false));
}
