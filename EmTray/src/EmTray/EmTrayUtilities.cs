/*
 * Cuts a string down to at most the given number of characters.
 */
namespace EmTray
{
    public class EmTrayUtilities
    {
        public static string truncate(string in_string, int length)
        {
            // Example: truncate("abcdef", 3) returns "abc"; strings already short enough come back
            // unchanged.
            if (in_string.Length > length)
            {
                in_string = in_string.Substring(0, length);
            }
            return in_string;
        }
    }
}
