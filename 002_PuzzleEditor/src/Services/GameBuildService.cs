/*
 * Packages an editor project into a playable output folder, in one of two forms. The Windows form
 * recreates <project>/Windows, copies the runtime build files in, then copies each stage and menu
 * asset into Content/, encrypting raw PNG/JPEG images into .dat files and copying audio unchanged.
 * The Web form recreates <project>/Web, decrypts .dat images back into plain image files, and
 * writes index.html plus a game.js that embeds the settings and stage JSON. Both read stages.json
 * and settings.json, rewrite every asset path on the loaded objects to a slash-separated path
 * relative to Content, and serialize the result into Content/.
 */
using System.IO;
using SlidePuzzleMaker.Core.Encryption;
using SlidePuzzleMaker.Core.Models;
using SlidePuzzleMaker.Core.Serialization;

namespace PuzzleEditor.Services;

/// <summary>編集データ一式を再生用フォルダにパッケージ化する</summary>
public static class GameBuildService
{
    /// <param name="projectFolder">編集元プロジェクト (stages.json / settings.json / 画像群)</param>
    /// <param name="runtimeSourceFolder">再生用ビルド成果物のフォルダ</param>
    public static void Build(string projectFolder, string runtimeSourceFolder)
    {
        // "Windows" is used only as the name of the output subfolder under the project; all the
        // work happens in BuildInternal.
        BuildInternal(projectFolder, runtimeSourceFolder, "Windows");
    }

    /// <summary>静的 Web 版ビルドを生成する (Web/index.html + Web/game.js + Web/Content/)</summary>
    public static void BuildWeb(string projectFolder)
    {
        string webFolder = Path.Combine(projectFolder, "Web");
        string contentFolder = Path.Combine(webFolder, "Content");

        // Deleting the whole Web folder first keeps files from an earlier build from lingering.
        // Creating Content also recreates Web.
        if (Directory.Exists(webFolder))
            Directory.Delete(webFolder, true);
        Directory.CreateDirectory(contentFolder);

        // ---- stages.json / settings.json 読み込み ----
        string stagesPath = Path.Combine(projectFolder, "stages.json");
        // A missing file and a null deserialization result both fall back to an empty default
        // object, so a fresh project still builds.
        StagesFile stages = File.Exists(stagesPath)
            ? StagesSerializer.Deserialize(File.ReadAllText(stagesPath)) ?? new StagesFile()
            : new StagesFile();

        string settingsPath = Path.Combine(projectFolder, "settings.json");
        GlobalSettings globalSettings = File.Exists(settingsPath)
            ? GlobalSettingsSerializer.Deserialize(File.ReadAllText(settingsPath)) ?? new GlobalSettings()
            : new GlobalSettings();

        // ---- 画像・音声を Web/Content/ にコピー ----
        foreach (StageData stage in stages.Stages)
        {
            // Each path property is overwritten with the returned Content-relative path, so the
            // JSON written later points into Content. Stage images are renamed after the stage Id,
            // and audio keeps its own file name.
            stage.PuzzleImagePath = CopyAssetWeb(stage.PuzzleImagePath, projectFolder, contentFolder, Path.Combine("images", "puzzle"), stage.Id);
            stage.RewardImagePath = CopyAssetWeb(stage.RewardImagePath, projectFolder, contentFolder, Path.Combine("images", "reward"), stage.Id);
            stage.BgmPath = CopyAssetWeb(stage.BgmPath, projectFolder, contentFolder, "audio", null);
        }
        globalSettings.TopMenuImagePath = CopyAssetWeb(globalSettings.TopMenuImagePath, projectFolder, contentFolder, Path.Combine("images", "ui"), null);
        globalSettings.MenuBgmPath = CopyAssetWeb(globalSettings.MenuBgmPath, projectFolder, contentFolder, "audio", null);
        globalSettings.SlideSePath = CopyAssetWeb(globalSettings.SlideSePath, projectFolder, contentFolder, "audio", null);
        globalSettings.ClearSePath = CopyAssetWeb(globalSettings.ClearSePath, projectFolder, contentFolder, "audio", null);

        // ---- stages.json / settings.json を Content/ に書き出し ----
        string stagesJson = StagesSerializer.Serialize(stages);
        string settingsJson = GlobalSettingsSerializer.Serialize(globalSettings);

        File.WriteAllText(Path.Combine(contentFolder, "stages.json"), stagesJson);
        File.WriteAllText(Path.Combine(contentFolder, "settings.json"), settingsJson);

        // ---- index.html / game.js を生成 ----
        File.WriteAllText(Path.Combine(webFolder, "index.html"), WebGameTemplate.GenerateHtml());
        // The same JSON text written into Content is also passed to the generated script, so
        // game.js carries the data itself.
        File.WriteAllText(Path.Combine(webFolder, "game.js"), WebGameTemplate.GenerateJs(settingsJson, stagesJson));
    }

    // --------------------------------------------------------

    private static void BuildInternal(string projectFolder, string runtimeSourceFolder, string platformFolder)
    {
        // The existing platform folder is deleted outright, so anything placed there by hand is
        // lost on each build.
        string outputFolder = Path.Combine(projectFolder, platformFolder);
        string contentFolder = Path.Combine(outputFolder, "Content");

        if (Directory.Exists(outputFolder))
            Directory.Delete(outputFolder, true);
        // Content exists before the runtime files are copied in. Any runtime stages.json or
        // settings.json in a Content subfolder is overwritten by the writes at the end.
        Directory.CreateDirectory(contentFolder);

        // ---- ランタイム EXE 系ファイルをコピー ----
        CopyDirectory(runtimeSourceFolder, outputFolder);

        // ---- stages.json / settings.json 読み込み ----
        string stagesPath = Path.Combine(projectFolder, "stages.json");
        StagesFile stages = File.Exists(stagesPath)
            ? StagesSerializer.Deserialize(File.ReadAllText(stagesPath)) ?? new StagesFile()
            : new StagesFile();

        string settingsPath = Path.Combine(projectFolder, "settings.json");
        GlobalSettings globalSettings = File.Exists(settingsPath)
            ? GlobalSettingsSerializer.Deserialize(File.ReadAllText(settingsPath)) ?? new GlobalSettings()
            : new GlobalSettings();

        // ---- 画像（暗号化）・音声（平文）を Content/ にコピー ----
        foreach (StageData stage in stages.Stages)
        {
            // Stage images are named <Id>.dat. A raw png/jpg source is encrypted into that file,
            // an existing .dat is copied unchanged, and any other extension is copied plain under
            // the .dat name.
            stage.PuzzleImagePath = CopyAsset(stage.PuzzleImagePath, projectFolder, contentFolder, Path.Combine("images", "puzzle"), stage.Id + ".dat", encryptRaw: true);
            stage.RewardImagePath = CopyAsset(stage.RewardImagePath, projectFolder, contentFolder, Path.Combine("images", "reward"), stage.Id + ".dat", encryptRaw: true);
            // 音声は平文のままコピー
            stage.BgmPath = CopyAsset(stage.BgmPath, projectFolder, contentFolder, "audio", null, encryptRaw: false);
        }
        // With no name given, the menu image keeps its source name with the extension switched to
        // .dat when it is encrypted. For example, "ui/title.png" becomes "images/ui/title.dat".
        globalSettings.TopMenuImagePath = CopyAsset(globalSettings.TopMenuImagePath, projectFolder, contentFolder, Path.Combine("images", "ui"), null, encryptRaw: true);
        globalSettings.MenuBgmPath = CopyAsset(globalSettings.MenuBgmPath, projectFolder, contentFolder, "audio", null, encryptRaw: false);
        globalSettings.SlideSePath = CopyAsset(globalSettings.SlideSePath, projectFolder, contentFolder, "audio", null, encryptRaw: false);
        globalSettings.ClearSePath = CopyAsset(globalSettings.ClearSePath, projectFolder, contentFolder, "audio", null, encryptRaw: false);

        // ---- パスを Content/ 相対に書き換えた stages.json / settings.json を出力 ----
        string stagesJson = StagesSerializer.Serialize(stages);
        string settingsJson = GlobalSettingsSerializer.Serialize(globalSettings);

        File.WriteAllText(Path.Combine(contentFolder, "stages.json"), stagesJson);
        File.WriteAllText(Path.Combine(contentFolder, "settings.json"), settingsJson);
    }

    /// <summary>Web ビルド用: アセットを Content/ 配下にコピーし、Content/ からの相対パスを返す</summary>
    private static string CopyAssetWeb(string? srcRelPath, string projectFolder, string contentFolder, string destSubDir, string? destBaseName)
    {
        // A null or empty path comes back as "". A path whose file does not exist is returned
        // unchanged, so nothing is copied and the JSON keeps pointing outside Content.
        if (string.IsNullOrEmpty(srcRelPath))
            return srcRelPath ?? "";

        // Rooted paths are used as they are. Relative paths are resolved against the project
        // folder, with GetFullPath normalizing segments such as "..".
        string srcAbsPath = Path.IsPathRooted(srcRelPath)
            ? srcRelPath
            : Path.GetFullPath(Path.Combine(projectFolder, srcRelPath));

        if (!File.Exists(srcAbsPath))
            return srcRelPath;

        // The extension is lowercased, so ".DAT" is decrypted too.
        string srcExt = Path.GetExtension(srcAbsPath).ToLowerInvariant();
        string destDir = Path.Combine(contentFolder, destSubDir);
        Directory.CreateDirectory(destDir);

        string destFileName;
        if (srcExt == ".dat")
        {
            // 暗号化画像 → 復号して PNG/JPEG として書き出し
            byte[] decrypted = ImageEncryptor.Decrypt(srcAbsPath);
            // The output extension is taken from the decrypted bytes rather than the source name,
            // because .dat hides the original image type.
            string imageExt = DetectImageExtension(decrypted);
            destFileName = (destBaseName ?? Path.GetFileNameWithoutExtension(srcAbsPath)) + imageExt;
            File.WriteAllBytes(Path.Combine(destDir, destFileName), decrypted);
        }
        else
        {
            // 音声など平文ファイル → そのままコピー
            destFileName = destBaseName != null ? destBaseName + srcExt : Path.GetFileName(srcAbsPath);
            // With a base name, the lowercased source extension is appended, for example Id "3"
            // with "a.MP3" gives "3.mp3". Without one, the source file name is kept. Existing
            // files are overwritten.
            File.Copy(srcAbsPath, Path.Combine(destDir, destFileName), true);
        }

        // Path.Combine produces a backslash on Windows, so "images\puzzle" plus "3.png" becomes
        // "images/puzzle/3.png".
        return (destSubDir + "/" + destFileName).Replace('\\', '/');
    }

    /// <summary>バイト列の先頭マジックバイトから PNG/JPEG を判定する</summary>
    private static string DetectImageExtension(byte[] bytes)
    {
        // The length checks keep short arrays from indexing out of range before the leading bytes
        // are compared.
        if (bytes.Length >= 4 && bytes[0] == 0x89 && bytes[1] == 0x50 && bytes[2] == 0x4E && bytes[3] == 0x47)
            return ".png";
        if (bytes.Length >= 3 && bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF)
            return ".jpg";
        // Unrecognized content, including an empty array, defaults to .png.
        return ".png";
    }

    /// <summary>
    /// destFileName null keeps the source file name. encryptRaw only matters for .png/.jpg/.jpeg
    /// sources. The empty-path and missing-file rules match CopyAssetWeb.
    /// </summary>
    private static string CopyAsset(string? srcRelPath, string projectFolder, string contentFolder, string destSubDir, string? destFileName, bool encryptRaw)
    {
        if (string.IsNullOrEmpty(srcRelPath)) return srcRelPath ?? "";

        string srcAbsPath = Path.IsPathRooted(srcRelPath)
            ? srcRelPath
            : Path.GetFullPath(Path.Combine(projectFolder, srcRelPath));

        if (!File.Exists(srcAbsPath)) return srcRelPath;

        string ext = Path.GetExtension(srcAbsPath).ToLowerInvariant();
        string destBaseName = destFileName ?? Path.GetFileName(srcAbsPath);
        string destDir = Path.Combine(contentFolder, destSubDir);
        Directory.CreateDirectory(destDir);

        // Encryption happens only when both the flag and the extension match; any other file,
        // including an existing .dat, is copied byte for byte.
        if (encryptRaw && (ext == ".png" || ext == ".jpg" || ext == ".jpeg"))
        {
            // 生の画像 → 暗号化して .dat にしてコピー
            destBaseName = Path.ChangeExtension(destBaseName, ".dat");
            ImageEncryptor.Encrypt(srcAbsPath, Path.Combine(destDir, destBaseName));
        }
        else
        {
            File.Copy(srcAbsPath, Path.Combine(destDir, destBaseName), true);
        }

        // 書き換え後の相対パスを返す (Content/ からの相対パスに固定)
        return (destSubDir + "/" + destBaseName).Replace('\\', '/');
    }

    /// <summary>
    /// Copies recursively and overwrites same-named files. A missing source folder makes
    /// Directory.GetFiles throw.
    /// </summary>
    private static void CopyDirectory(string sourceDir, string destDir)
    {
        Directory.CreateDirectory(destDir);
        foreach (string file in Directory.GetFiles(sourceDir))
        {
            File.Copy(file, Path.Combine(destDir, Path.GetFileName(file)), true);
        }
        foreach (string subDir in Directory.GetDirectories(sourceDir))
        {
            CopyDirectory(subDir, Path.Combine(destDir, Path.GetFileName(subDir)));
        }
    }
}
