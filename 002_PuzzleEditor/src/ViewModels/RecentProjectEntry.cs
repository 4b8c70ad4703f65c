using System.IO;
using System.Windows.Input;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// 直近プロジェクト一覧の1件
/// </summary>
public class RecentProjectEntry
{
    public RecentProjectEntry(string folderPath, Action<string> open)
    {
        FolderPath = folderPath;
        OpenCommand = new RelayCommand(() => open(folderPath));
    }

    public string FolderPath { get; }

    /// <summary>一覧に表示する名前 (フォルダ名)</summary>
    public string DisplayName => Path.GetFileName(FolderPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));

    public ICommand OpenCommand { get; }
}
