/*
 * Starts the game and writes any exception that ends it, caught or unhandled, as text to err.txt
 * beside the executable; each write replaces the file.
 */
using SlidePuzzle;

internal class Program
{
    private static void Main(string[] args)
    {
        AppDomain.CurrentDomain.UnhandledException += (_, e) =>
        {
            try { File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "err.txt"), e.ExceptionObject?.ToString() ?? "unknown error"); } catch { }
        };
        try
        {
            using var game = new Game1();
            game.Run();
        }
        catch (Exception ex)
        {
            try { File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "err.txt"), ex.ToString()); } catch { }
        }
    }
}
