using ElriZa.Content.SelriTixter;
using Xunit;

namespace ElriZa.Content.Tests
{
    public class SelriTixterTests
    {
        // As 056 does: the region's formats from SelriTixService, then SelriTixter formats a value with one of them.
        [Fact]
        public void FormatsNumberDateAndTextWithTheRegionsFormats()
        {
            var service = new SelriTixService("AU", "AUD");
            var formatter = new SelriTixter.SelriTixter(service.GetCultureString());
            var number = service.GetFieldFormatsByFormatString("!#,##0.00");
            var date = service.GetFieldFormatsByType("date")[1];

            Assert.Equal("$", service.GetCurrencySymbol());
            Assert.Equal("1,234.50", formatter.GetFormattedValue("1234.5", number.formatString));
            Assert.Equal("25 December 2024", formatter.GetFormattedValue("25/12/2024", date.formatString));
            Assert.Equal("SMITH & CO", formatter.GetFormattedValue("Smith & Co", "*upper"));
        }

        [Theory]
        [InlineData("1234", "!cardtext", "one thousand two hundred and thirty-four")]
        [InlineData("21.5", "!dollartext~upper", "TWENTY-ONE AND 50/100")]
        [InlineData("3/1/2024", "@d MMMM yyyy ~ordinal", "3rd January 2024")]
        [InlineData("22/1/2024", "@d MMMM ~ordinal~upper", "22ND JANUARY")]
        [InlineData("true", "^r", "false")]
        [InlineData("no", "^r", "true")]
        [InlineData("mcdonald", "*firstcap", "Mcdonald")]
        [InlineData("abc", "!#,##0", "abc")]            // not a number: unchanged
        [InlineData("31/02/2024", "@dd/MM/yyyy", "31/02/2024")] // not a date: unchanged
        [InlineData("", "@dd/MM/yyyy", "")]
        [InlineData("x", "?anything", "x")]           // unknown code: unchanged
        public void FormatRules(string raw, string format, string expected)
        {
            Assert.Equal(expected, new SelriTixter.SelriTixter("en-AU").GetFormattedValue(raw, format));
        }

        [Fact]
        public void EuroReplacesPoundOnlyInNumberFormats()
        {
            var formatter = new SelriTixter.SelriTixter("en-GB");
            Assert.Equal("€1,000.00", formatter.GetFormattedValue("1000", "!£#,##0.00", "€"));
            Assert.Equal("£1,000.00", formatter.GetFormattedValue("1000", "!£#,##0.00"));
        }

        [Theory]
        [InlineData("\\# $,0.00", "!$#,0.00")]
        [InlineData("\\* CardText \\* Upper", "!cardtext~upper")]
        [InlineData("\\@ \"dd/MM/yyyy\"", "@dd/MM/yyyy")]
        [InlineData("\\* Upper", "*upper")]
        public void MergeFieldSwitchesBecomeFormatStrings(string mergeFieldSwitch, string expected)
        {
            Assert.Equal(expected, new SelriTixConverterService().ConvertMergeFieldSwitchToFormatString(mergeFieldSwitch));
        }

        [Fact]
        public void UnknownRegionHasNoFormatsButTheUnformattedChoice()
        {
            var service = new SelriTixService("ZZ");
            Assert.Equal("Unformatted", Assert.Single(service.GetFieldFormatsByType("number")).description);
            Assert.Empty(service.GetFieldFormatsByType("boolean"));
        }
    }
}
