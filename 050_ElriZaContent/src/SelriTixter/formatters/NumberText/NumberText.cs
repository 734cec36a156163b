namespace ElriZa.Content.SelriTixter.formatters.NumberText
{
    /// <summary>
    /// Writes a whole number in English words, e.g. 1234 as "one thousand two hundred and thirty-four".
    /// </summary>
    public class NumberText
    {
        private static readonly string[] Units = { "zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
            "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen" };
        private static readonly string[] Tens = { "", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety" };
        private static readonly string[] Scales = { "billion", "million", "thousand" };

        public string ToText(int num)
        {
            if (num == 0) return Units[0];
            if (num < 0) return "minus " + ToText(-(long)num);
            return ToText((long)num);
        }

        private string ToText(long num)
        {
            var words = string.Empty;
            long[] divisors = { 1000000000, 1000000, 1000 };
            for (var i = 0; i < divisors.Length; i++)
            {
                if (num >= divisors[i])
                {
                    words += UnderThousand(num / divisors[i], false) + " " + Scales[i] + " ";
                    num %= divisors[i];
                }
            }
            if (num > 0) words += UnderThousand(num, words.Length > 0);
            return words.Trim();
        }

        private static string UnderThousand(long num, bool andBefore)
        {
            var words = string.Empty;
            if (num >= 100)
            {
                words = Units[num / 100] + " hundred";
                num %= 100;
                if (num > 0) words += " and ";
            }
            else if (andBefore) words = "and ";
            if (num >= 20) words += Tens[num / 10] + (num % 10 > 0 ? "-" + Units[num % 10] : "");
            else if (num > 0) words += Units[num];
            return words;
        }
    }
}
