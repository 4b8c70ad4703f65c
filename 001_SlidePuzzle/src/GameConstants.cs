namespace SlidePuzzle;

/// <summary>
/// Size of the virtual screen that every scene lays out in; Game1 scales it to the back buffer.
/// </summary>
public static class GameConstants
{
    public const int VirtualWidth = 1280;
    public const int VirtualHeight = 720;
}
