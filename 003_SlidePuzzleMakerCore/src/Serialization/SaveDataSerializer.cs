/*
 * Writes the save data as indented JSON and reads it back.
 */
using System.Text.Json;
using System.Threading.Tasks;
using SlidePuzzleMaker.Core.Models;
namespace SlidePuzzleMaker.Core.Serialization;
public static class SaveDataSerializer
{
    public static async Task SaveAsync(SaveFile saveFile, string filePath)
    {
        var json = JsonSerializer.Serialize(saveFile, SerializerOptions.Json);
        await System.IO.File.WriteAllTextAsync(filePath, json).ConfigureAwait(false);
    }
    public static async Task<SaveFile> LoadAsync(string filePath)
    {
        // A missing file yields an empty record list, so a first run needs no save on disk; a JSON
        // null likewise falls back to an empty save.
        if (!System.IO.File.Exists(filePath)) return new SaveFile();
        var json = await System.IO.File.ReadAllTextAsync(filePath).ConfigureAwait(false);
        return JsonSerializer.Deserialize<SaveFile>(json, SerializerOptions.Json) ?? new SaveFile();
    }
}
