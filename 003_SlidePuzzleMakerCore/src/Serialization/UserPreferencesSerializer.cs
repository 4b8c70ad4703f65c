/*
 * Parses and writes user preferences as indented JSON; parsing never throws.
 */
using System.Text.Json;
using System.Threading.Tasks;
using SlidePuzzleMaker.Core.Models;
namespace SlidePuzzleMaker.Core.Serialization;
public static class UserPreferencesSerializer
{
    public static UserPreferences Deserialize(string json)
    {
        // Any parse error or a JSON null gives a default instance, so an unreadable file resets
        // every preference to its default.
        try { return JsonSerializer.Deserialize<UserPreferences>(json, SerializerOptions.Json) ?? new UserPreferences(); }
        catch { return new UserPreferences(); }
    }
    public static async Task SaveAsync(UserPreferences prefs, string path)
    {
        var json = JsonSerializer.Serialize(prefs, SerializerOptions.Json);
        await System.IO.File.WriteAllTextAsync(path, json).ConfigureAwait(false);
    }
}
