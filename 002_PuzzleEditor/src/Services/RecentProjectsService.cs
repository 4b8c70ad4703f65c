/*
 * Keeps a most-recent-first list of project folder paths, stored as a JSON string array under the
 * user's local application data folder. Add loads the list, moves the given path to the front,
 * trims it to ten entries and saves it.
 */
using System.IO;
using System.Text.Json;

namespace PuzzleEditor.Services;

/// <summary>最近使ったプロジェクトの管理 (最大 10 件)</summary>
public static class RecentProjectsService
{
    private static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "PuzzleEditor", "recent.json");

    private const int MaxCount = 10;

    public static List<string> Load()
    {
        if (!File.Exists(FilePath))
            return new List<string>();

        try
        {
            string json = File.ReadAllText(FilePath);
            return JsonSerializer.Deserialize<List<string>>(json) ?? new List<string>();
        }
        catch
        {
            // Any read or parse failure yields an empty list instead of an exception.
            return new List<string>();
        }
    }

    public static void Add(string projectFolder)
    {
        var list = Load();
        // Remove drops only the first exact, case-sensitive match before the path is reinserted at
        // the front.
        list.Remove(projectFolder);
        list.Insert(0, projectFolder);
        // With ten stored entries, adding a new path makes eleven, and the oldest is dropped.
        if (list.Count > MaxCount)
            list.RemoveRange(MaxCount, list.Count - MaxCount);

        Save(list);
    }

    private static void Save(List<string> list)
    {
        var dir = Path.GetDirectoryName(FilePath)!;
        Directory.CreateDirectory(dir);
        File.WriteAllText(FilePath, JsonSerializer.Serialize(list));
    }
}
