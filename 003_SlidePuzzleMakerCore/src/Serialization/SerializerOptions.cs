/*
 * One shared options instance, so every serializer here writes indented JSON.
 */
using System.Text.Json;
namespace SlidePuzzleMaker.Core.Serialization;

internal static class SerializerOptions
{
    internal static readonly JsonSerializerOptions Json = new() { WriteIndented = true };
}
