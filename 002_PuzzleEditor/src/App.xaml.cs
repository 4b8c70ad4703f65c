using System.Windows;

namespace PuzzleEditor;

public partial class App : Application
{
}
