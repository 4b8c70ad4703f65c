using System.Reflection;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;
using SlidePuzzle.Scenes;
using SlidePuzzleMaker.Core.Models;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace SlidePuzzle.Tests;

public sealed class TempDir : IDisposable
{
    public string Path { get; } = Directory.CreateTempSubdirectory("slidepuzzle-tests").FullName;

    public string Write(string relativePath, byte[] bytes)
    {
        var full = System.IO.Path.Combine(Path, relativePath);
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(full)!);
        File.WriteAllBytes(full, bytes);
        return full;
    }

    public void Dispose() => Directory.Delete(Path, true);
}

public static class TestData
{
    public static readonly byte[] Png = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==");

    /// <summary>A PCM WAV file: 8 kHz, 16-bit mono, 800 samples of silence.</summary>
    public static byte[] Wav()
    {
        using var ms = new MemoryStream();
        using var w = new BinaryWriter(ms);
        const int dataLength = 1600;
        w.Write("RIFF"u8); w.Write(36 + dataLength); w.Write("WAVE"u8);
        w.Write("fmt "u8); w.Write(16); w.Write((short)1); w.Write((short)1);
        w.Write(8000); w.Write(16000); w.Write((short)2); w.Write((short)16);
        w.Write("data"u8); w.Write(dataLength); w.Write(new byte[dataLength]);
        return ms.ToArray();
    }

    public static StageData Stage(string id, int timeLimit = 0, int maxMoves = 0) => new()
    {
        Id = id,
        Level = 1,
        Grid = new GridSize { Columns = 3, Rows = 3 },
        ClearConditions = new ClearConditions { TimeLimitSeconds = timeLimit, MaxMoves = maxMoves },
    };

    public static GlobalSettings FullSettings() => new()
    {
        Title = "My Puzzle", Author = "Me", TopMenuImagePath = "images/ui/top.png", MenuBgmPath = "audio/menu.ogg",
        SlideSePath = "audio/slide.wav", ClearSePath = "audio/clear.wav", AllClearMessage = "Thanks!",
        GalleryPassword = "open", DefaultLanguage = "Ja",
    };
}

/// <summary>
/// Drives scenes the way Game1 does: one Update a frame, with this frame's and the previous
/// frame's input in virtual coordinates.
/// </summary>
public static class Input
{
    public static readonly GameTime Frame = new(TimeSpan.Zero, TimeSpan.FromSeconds(0.2));

    public static MouseState Mouse(int x, int y, bool pressed = false) =>
        new(x, y, 0, pressed ? ButtonState.Pressed : ButtonState.Released, ButtonState.Released,
            ButtonState.Released, ButtonState.Released, ButtonState.Released);

    /// <summary>A press frame, then a release frame: both click edges the scenes listen for.</summary>
    public static void Click(IScene scene, int x, int y)
    {
        scene.Update(Frame, Mouse(x, y, true), Mouse(x, y), default, default);
        scene.Update(Frame, Mouse(x, y), Mouse(x, y, true), default, default);
    }

    /// <summary>A key press frame, then an idle frame that lets a started slide finish.</summary>
    public static void Key(IScene scene, Keys key)
    {
        scene.Update(Frame, Mouse(0, 0), Mouse(0, 0), new KeyboardState(key), default);
        Idle(scene);
    }

    public static void Idle(IScene scene) => scene.Update(Frame, Mouse(0, 0), Mouse(0, 0), default, default);
}

public static class Private
{
    private static FieldInfo Field(object o, string name) =>
        o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)
        ?? throw new MissingFieldException(o.GetType().Name, name);

    public static T Get<T>(this object o, string name) => (T)Field(o, name).GetValue(o)!;

    public static void Set(this object o, string name, object value) => Field(o, name).SetValue(o, value);
}
