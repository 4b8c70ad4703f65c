/*
 * Converts GlobalSettings to and from indented JSON with the shared options.
 */
using System.Text.Json;
using SlidePuzzleMaker.Core.Models;
namespace SlidePuzzleMaker.Core.Serialization;
public static class GlobalSettingsSerializer
{
    public static string Serialize(GlobalSettings settings) => JsonSerializer.Serialize(settings, SerializerOptions.Json);
    /// <summary>
    /// The null-forgiving operator lets a JSON literal null come back as null instead of throwing.
    /// </summary>
    public static GlobalSettings Deserialize(string json) => JsonSerializer.Deserialize<GlobalSettings>(json, SerializerOptions.Json)!;
}
