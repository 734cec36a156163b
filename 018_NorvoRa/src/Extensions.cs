/*
 * Removes every character not allowed in a file name, so "Q1: Plan?" becomes "Q1 Plan".
 */
using System;
using System.IO;


namespace NorvoRa
{
    public static class Extensions
    {
        public static String StripInvalidPathChars(this String text)
        {
            Array.ForEach(Path.GetInvalidFileNameChars(), c => text = text.Replace(c.ToString(), ""));
            return text;
        }
    }
}
