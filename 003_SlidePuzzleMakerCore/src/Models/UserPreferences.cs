/*
 * Per-user options with defaults of volume 10, empty language, 1280x720 windowed and gallery
 * locked; a new instance is the fallback when parsing fails.
 */
namespace SlidePuzzleMaker.Core.Models;

public class UserPreferences
{
    public int MasterVolume { get; set; } = 10;
    public int BgmVolume    { get; set; } = 10;
    public int SeVolume     { get; set; } = 10;
    public string Language   { get; set; } = "";
    public string Resolution { get; set; } = "1280x720";
    public string WindowMode { get; set; } = "Windowed";
    public bool GalleryUnlocked { get; set; } = false;
}
