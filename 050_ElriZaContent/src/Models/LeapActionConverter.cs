/*
 * Turns a LeapAction value into its member name in lower case.
 */
using System;

namespace ElriZa.Content.Models
{
    public static class LeapActionConverter
    {
        public static string GetString(this LeapAction action) => action.ToString().ToLower();
    }
}
