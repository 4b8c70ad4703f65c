/*
 * Base for the view models. OnPropertyChanged defaults to the calling member's name, and
 * SetProperty assigns and notifies only when the new value differs under the type's default
 * equality, returning whether it changed.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// PropertyChanged 通知付き ViewModel 基底クラス
/// </summary>
public abstract class ViewModelBase : INotifyPropertyChanged
{
    /// <inheritdoc />
    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string? name = null)
        => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

    protected bool SetProperty<T>(ref T field, T value, [CallerMemberName] string? name = null)
    {
        if (EqualityComparer<T>.Default.Equals(field, value)) return false;
        field = value;
        OnPropertyChanged(name);
        return true;
    }
}
