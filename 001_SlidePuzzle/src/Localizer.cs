/*
 * Translates UI text. English strings double as keys, and T returns the Japanese entry when the
 * language is Japanese, or the key itself otherwise. A key missing from the table shows in English
 * even in Japanese mode.
 */
using SlidePuzzleMaker.Core.Models;

namespace SlidePuzzle;

public static class Localizer
{
    /// <summary>
    /// Set through GameContext.ApplyLanguage. It is static, so every scene sees a change at once.
    /// </summary>
    public static LanguageEnum Language { get; set; } = LanguageEnum.En;

    private static readonly Dictionary<string, string> _ja = new()
    {
        ["Back"] = "戻る",
        ["Yes"] = "はい",
        ["No"] = "いいえ",
        ["Cancel"] = "キャンセル",
        ["Options"] = "オプション",
        ["Stage Select"] = "ステージ選択",
        ["Stage"] = "ステージ",
        ["Start"] = "スタート",
        ["Gallery"] = "ギャラリー",
        ["Exit"] = "終了",
        ["No stages found."] = "ステージが見つかりません",
        ["Cleared"] = "クリア済",
        ["Pause"] = "一時停止",
        ["Resume"] = "再開",
        ["Moves:"] = "手数:",
        ["Time:"] = "時間:",
        ["Left:"] = "残り:",
        ["Max:"] = "最大:",
        ["PAUSED"] = "ポーズ中",
        ["CLEAR!"] = "クリア！",
        ["ALL CLEAR!"] = "全クリア！",
        ["Congratulations!"] = "おめでとうございます！",
        ["Next Stage"] = "次のステージ",
        ["No gallery items yet."] = "ギャラリーにアイテムがありません",
        ["OPTIONS"] = "オプション",
        ["Volume"] = "音量",
        ["Master"] = "マスター",
        ["Resolution"] = "解像度",
        ["Window Mode"] = "ウィンドウモード",
        ["Windowed"] = "ウィンドウ",
        ["Fullscreen"] = "フルスクリーン",
        ["Borderless"] = "ボーダーレス",
        ["Delete Save"] = "セーブ消去",
        ["Gallery: ON"] = "ギャラリー: ON",
        ["Gallery Unlock"] = "ギャラリー解放",
        ["Delete save data?"] = "セーブデータを削除しますか？",
        ["Unlock"] = "解放",
        ["Enter Gallery Password"] = "ギャラリーパスワードを入力",
        ["Wrong password"] = "パスワードが違います",
        ["Language"] = "言語",
        ["Licenses"] = "ライセンス",
        ["Quit?"] = "終了しますか？",
    };

    /// <summary>
    /// T("Pause") gives "一時停止" in Japanese and "Pause" in English, while a key with no entry comes
    /// back unchanged. Lookup is case-sensitive, so "OPTIONS" and "Options" are separate entries.
    /// </summary>
    public static string T(string key) =>
        Language == LanguageEnum.Ja && _ja.TryGetValue(key, out var ja) ? ja : key;
}
