/*
 * AES-encrypts a file into a fresh 16-byte IV followed by the ciphertext, and splits that layout
 * apart again to decrypt; both directions use the one static Key.
 */
using System;
using System.IO;
using System.Security.Cryptography;
namespace SlidePuzzleMaker.Core.Encryption;

public static class ImageEncryptor
{
    private static readonly byte[] Key = System.Text.Encoding.UTF8.GetBytes("REPLACE_WITH_32_BYTE_SECRET_KEY!");

    public static void Encrypt(string sourcePath, string destPath)
    {
        using var aes = Aes.Create();
        aes.Key = Key;
        aes.GenerateIV();
        var plain = File.ReadAllBytes(sourcePath);
        using var enc   = aes.CreateEncryptor();
        var cipher      = enc.TransformFinalBlock(plain, 0, plain.Length);
        using var output = File.Create(destPath);
        // The IV is stored unencrypted ahead of the ciphertext because DecryptBytes reads it back
        // from the first 16 bytes.
        output.Write(aes.IV,    0, aes.IV.Length);
        output.Write(cipher, 0, cipher.Length);
    }

    public static byte[] Decrypt(string datPath) =>
        DecryptBytes(File.ReadAllBytes(datPath));

    public static byte[] DecryptBytes(byte[] datBytes)
    {
        // Input shorter than 16 bytes makes Array.Copy throw before any decryption starts.
        var iv     = new byte[16];
        Array.Copy(datBytes, 0, iv, 0, 16);
        var cipher = new byte[datBytes.Length - 16];
        Array.Copy(datBytes, 16, cipher, 0, cipher.Length);
        using var aes = Aes.Create();
        aes.Key = Key; aes.IV = iv;
        using var dec = aes.CreateDecryptor();
        return dec.TransformFinalBlock(cipher, 0, cipher.Length);
    }
}
