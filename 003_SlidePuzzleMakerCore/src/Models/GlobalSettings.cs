/*
 * Game-wide settings: title, author, menu image and sound paths, all-clear message, gallery
 * password and default language; every string starts empty rather than null.
 */
namespace SlidePuzzleMaker.Core.Models;

public class GlobalSettings
{
    public string Title { get; set; } = string.Empty;

    public string Author { get; set; } = string.Empty;

    public string TopMenuImagePath { get; set; } = string.Empty;

    public string MenuBgmPath { get; set; } = string.Empty;

    public string SlideSePath { get; set; } = string.Empty;

    public string ClearSePath { get; set; } = string.Empty;

    public string AllClearMessage { get; set; } = string.Empty;

    public string GalleryPassword { get; set; } = string.Empty;

    public string DefaultLanguage { get; set; } = "En";
}
