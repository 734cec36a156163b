/*
 * Flag set of registry change kinds; values are powers of two, so Key | Value is 5.
 */
namespace ElriZa.Services.Utils
{
    using System;
    using System.Diagnostics.CodeAnalysis;

    [Flags]
    public enum RegChangeNotifyFilter
    {
        Key = 1,
        Attribute = 2,
        Value = 4,
        Security = 8,
    }
}
