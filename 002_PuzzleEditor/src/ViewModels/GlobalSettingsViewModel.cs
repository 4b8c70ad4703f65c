using SlidePuzzleMaker.Core.Models;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// グローバル設定の ViewModel
/// </summary>
public class GlobalSettingsViewModel : ViewModelBase
{
    private string _title;
    private string _author;
    private string _topMenuImagePath;
    private string _menuBgmPath;
    private string _slideSePath;
    private string _clearSePath;
    private string _allClearMessage;
    private string _galleryPassword;
    private string _defaultLanguage;

    public GlobalSettingsViewModel() : this(new GlobalSettings()) { }

    public GlobalSettingsViewModel(GlobalSettings settings)
    {
        _title = settings.Title;
        _author = settings.Author;
        _topMenuImagePath = settings.TopMenuImagePath;
        _menuBgmPath = settings.MenuBgmPath;
        _slideSePath = settings.SlideSePath;
        _clearSePath = settings.ClearSePath;
        _allClearMessage = settings.AllClearMessage;
        _galleryPassword = settings.GalleryPassword;
        _defaultLanguage = settings.DefaultLanguage;
    }

    // ---------- プロパティ ----------
    public string Title { get => _title; set => SetProperty(ref _title, value); }
    public string Author { get => _author; set => SetProperty(ref _author, value); }
    public string TopMenuImagePath { get => _topMenuImagePath; set => SetProperty(ref _topMenuImagePath, value); }
    public string MenuBgmPath { get => _menuBgmPath; set => SetProperty(ref _menuBgmPath, value); }
    public string SlideSePath { get => _slideSePath; set => SetProperty(ref _slideSePath, value); }
    public string ClearSePath { get => _clearSePath; set => SetProperty(ref _clearSePath, value); }
    public string AllClearMessage { get => _allClearMessage; set => SetProperty(ref _allClearMessage, value); }
    public string GalleryPassword { get => _galleryPassword; set => SetProperty(ref _galleryPassword, value); }
    public string DefaultLanguage { get => _defaultLanguage; set => SetProperty(ref _defaultLanguage, value); }

    /// <summary>GlobalSettings モデルに変換して返す</summary>
    public GlobalSettings ToModel() => new()
    {
        Title = _title,
        Author = _author,
        TopMenuImagePath = _topMenuImagePath,
        MenuBgmPath = _menuBgmPath,
        SlideSePath = _slideSePath,
        ClearSePath = _clearSePath,
        AllClearMessage = _allClearMessage,
        GalleryPassword = _galleryPassword,
        DefaultLanguage = _defaultLanguage
    };
}
