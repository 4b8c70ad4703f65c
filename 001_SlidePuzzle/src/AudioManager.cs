/*
 * Plays a looping background track and two sound effects through MonoGame's MediaPlayer and
 * SoundEffect. It reads either plain files or .dat files decrypted with ImageEncryptor. A
 * decrypted track is written to a temporary file, since Song.FromUri takes a Uri. StopBgm deletes
 * that file and clears the current path, so every track change, failed load and Dispose goes
 * through it. Volumes are kept as 0–10 steps and turned into the two global MonoGame volumes
 * whenever one changes.
 */
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Media;
using SlidePuzzleMaker.Core.Encryption;

namespace SlidePuzzle;

public class AudioManager : IDisposable
{
    private SoundEffect? _slideSe;
    private SoundEffect? _clearSe;
    private Song? _bgmSong;
    private string _bgmTempFile = "";
    private string _currentBgmPath = "";
    private bool _disposed;

    /// <summary>
    /// Volume steps run from 0 to 10. The setters clamp, so 12 becomes 10 and -1 becomes 0.
    /// </summary>
    private int _masterVolume = 10;
    private int _bgmVolume = 10;
    private int _seVolume = 10;

    public int MasterVolume { get => _masterVolume; set { _masterVolume = Math.Clamp(value, 0, 10); ApplyVolume(); } }
    public int BgmVolume { get => _bgmVolume; set { _bgmVolume = Math.Clamp(value, 0, 10); ApplyVolume(); } }
    public int SeVolume { get => _seVolume; set { _seVolume = Math.Clamp(value, 0, 10); ApplyVolume(); } }

    /// <summary>
    /// Multiplies master by channel: master 5 and BGM 8 give MediaPlayer.Volume 0.5 × 0.8 = 0.4.
    /// SoundEffect.MasterVolume is global, so it scales every sound effect at once.
    /// </summary>
    public void ApplyVolume()
    {
        try { MediaPlayer.Volume = (_masterVolume / 10f) * (_bgmVolume / 10f); } catch { }
        try { SoundEffect.MasterVolume = (_masterVolume / 10f) * (_seVolume / 10f); } catch { }
    }

    /// <summary>
    /// Disposes any previous effects first. An empty or missing path leaves that effect null, and
    /// PlaySlide or PlayClear then does nothing.
    /// </summary>
    public void LoadEffects(string slideSeFullPath, string clearSeFullPath)
    {
        _slideSe?.Dispose();
        _clearSe?.Dispose();
        _slideSe = LoadWav(slideSeFullPath);
        _clearSe = LoadWav(clearSeFullPath);
    }

    public void PlaySlide()
    {
        try { _slideSe?.Play(); } catch { }
    }

    public void PlayClear()
    {
        try { _clearSe?.Play(); } catch { }
    }

    public void PlayBgm(string fullPath)
    {
        // Asking for the current track does not restart it, so scenes can call this every time
        // they open; a paused current track plays on.
        if (string.IsNullOrEmpty(fullPath)) return;
        if (fullPath == _currentBgmPath) { ResumeBgm(); return; }
        if (!File.Exists(fullPath)) return;
        // Stops the old track and deletes its temp file before a new one is resolved, since
        // _bgmTempFile holds only one path.
        StopBgm();
        try
        {
            var playPath = ResolveBgmPath(fullPath);
            if (playPath == null) return;
            _bgmSong = Song.FromUri("bgm", new Uri(playPath));
            MediaPlayer.IsRepeating = true;
            MediaPlayer.Play(_bgmSong);
            // Set only after playback starts, so a failed load leaves no current path and the next
            // call tries again.
            _currentBgmPath = fullPath;
        }
        catch
        {
            // Also deletes a temp file that ResolveBgmPath wrote before Song.FromUri or Play
            // threw.
            StopBgm();
        }
    }

    public void StopBgm()
    {
        try { MediaPlayer.Stop(); } catch { }
        _bgmSong?.Dispose();
        _bgmSong = null;
        if (!string.IsNullOrEmpty(_bgmTempFile))
        {
            try { File.Delete(_bgmTempFile); } catch { }
            _bgmTempFile = "";
        }
        _currentBgmPath = "";
    }

    public void PauseBgm()
    {
        try { MediaPlayer.Pause(); } catch { }
    }

    public void ResumeBgm()
    {
        try { MediaPlayer.Resume(); } catch { }
    }

    /// <summary>
    /// Returns non-.dat paths unchanged. For .dat, the extension before .dat sets the temp file's
    /// type: "theme.ogg.dat" decrypts to "&lt;guid&gt;.ogg" in the temp folder. Returns null if
    /// decryption or writing fails, and PlayBgm then gives up silently.
    /// </summary>
    private string? ResolveBgmPath(string fullPath)
    {
        if (!Path.GetExtension(fullPath).Equals(".dat", StringComparison.OrdinalIgnoreCase))
            return fullPath;

        try
        {
            var originalExt = Path.GetExtension(Path.GetFileNameWithoutExtension(fullPath)).ToLowerInvariant();
            var decryptedBytes = ImageEncryptor.Decrypt(fullPath);
            var tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + originalExt);
            File.WriteAllBytes(tempPath, decryptedBytes);
            _bgmTempFile = tempPath;
            return tempPath;
        }
        catch
        {
            return null;
        }
    }

    private static SoundEffect? LoadWav(string fullPath)
    {
        if (string.IsNullOrEmpty(fullPath) || !File.Exists(fullPath)) return null;
        try
        {
            byte[] data;
            if (Path.GetExtension(fullPath).Equals(".dat", StringComparison.OrdinalIgnoreCase))
                data = ImageEncryptor.Decrypt(fullPath);
            else
                data = File.ReadAllBytes(fullPath);

            // Data shorter than four bytes, or not starting with the expected header, yields null
            // instead of reaching FromStream.
            if (data.Length < 4 || data[0] != 0x52 || data[1] != 0x49 || data[2] != 0x46 || data[3] != 0x46)
                return null;

            using var stream = new MemoryStream(data);
            return SoundEffect.FromStream(stream);
        }
        catch { return null; }
    }

    public void Dispose()
    {
        // A second call does nothing.
        if (_disposed) return;
        _disposed = true;
        StopBgm();
        _slideSe?.Dispose();
        _clearSe?.Dispose();
    }
}
