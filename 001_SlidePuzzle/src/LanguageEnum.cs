/*
 * Declares the two language values, En and Ja, as a plain enum.
 */
namespace SlidePuzzle
{
    public enum LanguageEnum
    {
        En,
        Ja
    }

}
