/*
 * Wraps a parameterless action and an optional enabling predicate as an ICommand. With no
 * predicate the command is always enabled, the parameter is ignored, and WPF's RequerySuggested
 * drives re-evaluation.
 */
using System.Windows.Input;

namespace PuzzleEditor.ViewModels;

/// <summary>
/// ICommand の実装
/// </summary>
public class RelayCommand : ICommand
{
    private readonly Action _execute;
    private readonly Func<bool>? _canExecute;

    public RelayCommand(Action execute, Func<bool>? canExecute = null)
    {
        _execute = execute;
        _canExecute = canExecute;
    }

    public event EventHandler? CanExecuteChanged
    {
        add => CommandManager.RequerySuggested += value;
        remove => CommandManager.RequerySuggested -= value;
    }

    public bool CanExecute(object? parameter) => _canExecute?.Invoke() ?? true;
    public void Execute(object? parameter) => _execute();
}
