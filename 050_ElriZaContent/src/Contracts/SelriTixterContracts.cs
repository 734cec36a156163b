using System.Collections.Generic;

namespace ElriZa.Content.SelriTixter
{
    /// <summary>Formats a raw field value with a format string ("N:…", "D:…", "T:…", "B:…").</summary>
    public interface ISelriTixter
    {
        string GetFormattedValue(string rawValue, string formatString, string currencySymbol = "");
        string CleanUpValue(string value);
    }

    /// <summary>Formats a raw value with the pattern of one kind of format.</summary>
    public interface IFieldFormatter
    {
        string GetFormattedValue(string rawValue, string formatString);
    }

    /// <summary>Turns one kind of Word merge-field switch into a format string.</summary>
    public interface ISwitchConverter
    {
        bool CanConvert(string mergeFieldSwitch);
        string Convert(string mergeFieldSwitch);
    }

    /// <summary>The field formats of a region and its culture and currency.</summary>
    public interface ISelriTixService
    {
        IList<FieldFormat> GetFieldFormatsByType(string formatType);
        FieldFormat GetFieldFormatsByFormatString(string formatString);
        string GetCultureString();
        string GetCurrencySymbol();
    }

    /// <summary>Converts a Word merge-field switch into a format string.</summary>
    public interface ISelriTixConverterService
    {
        string ConvertMergeFieldSwitchToFormatString(string mergeFieldSwitch);
    }
}
