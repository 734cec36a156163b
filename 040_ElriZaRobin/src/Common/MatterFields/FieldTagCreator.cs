/*
 * Maps tag names to shared FieldTag objects and gives each one a display color, picked from a
 * fixed swatch list by hashing the tag name, so the same name always gets the same color. The
 * caller's dictionary caches the tags, so a tag name seen again returns the first FieldTag created
 * for it, along with its color.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldTagCreator
    {
        //Pulled from microsoft.com Design Pallet: https://docs.microsoft.com/en-us/windows/uwp/design/style/color-schemes

        private static readonly string[] colorSwatches = new[]
        {
                "#4F6BED", // Light:#4F6BED, Dark:#4464A5
                "#0078D4", // Light:#0078D4, Dark:#00539C
                "#004E8C", // Light:#004E8C, Dark:#004275
                "#038387", // Light:#038387, Dark:#005B70
                "#498205", // Light:#498205, Dark:#486860
                "#0B6A0B", // Light:#0B6A0B, Dark:#0B5A0B
                "#C239B3", // Light:#C239B3, Dark:#E3008C
                "#E3008C", // Light:#E3008C, Dark:#C30052
                "#881798", // Light:#881798, Dark:#7A3B69
                "#5C2E91", // Light:#5C2E91, Dark:#373277
                "#1D1D1D", // Light:#1D1D1D, Dark:#393939
                "#CA5010", // Light:#CA5010, Dark:#986F0B
                "#EE1111", // Light:#EE1111, Dark:#500000
                "#D13438", // Light:#D13438, Dark:#750B1C
                "#A4262C", // Light:#A4262C, Dark:#7A7574
                "#8764B8", // Light:#8764B8, Dark:#30284C
                "#986F0B", // Light:#986F0B, Dark:#8E562E
                "#750B1C", // Light:#750B1C, Dark:#69797E
                "#7A7574", // Light:#7A7574, Dark:#393939
                "#005B70", // Light:#005B70, Dark:#4F6BED
                "#8E562E", // Light:#8E562E, Dark:#004275
                "#69797E", // Light:#69797E, Dark:#8E562E
                "#393939", // Light:#393939, Dark:#69797E
                "#4F6BED" // Light:#4F6BED, Dark:#4464A5
            };

        /// <summary>
        /// Duplicates in tagNames each add the same cached FieldTag to the result, so the returned
        /// list keeps the input's count and order.
        /// </summary>
        public static List<FieldTag> GetOrCreateTags(Dictionary<string, FieldTag> allTags, List<string> tagNames)
        {
            List<FieldTag> validTags = new List<FieldTag>();

            foreach (string tagName in tagNames)
            {
                if (!allTags.ContainsKey(tagName))
                {
                    FieldTag newTag = new FieldTag
                    {
                        Tag = tagName,
                        TagColor = GetTagColorFromDisplayName(tagName)
                    };

                    allTags.Add(tagName, newTag);

                }

                validTags.Add(allTags[tagName]);
            }

            return validTags;
        }

        /// <summary>
        /// Each character is shifted left by its index modulo 8, that value is added to the
        /// character shifted right by 8 minus that amount, and the results are XORed together. The
        /// result modulo the swatch count picks the color. For "A" (65) at index 0 this gives 65 +
        /// (65 &gt;&gt; 8) = 65, and 65 % 24 = 17, which selects the eighteenth swatch. Null or
        /// empty names use index 0.
        /// </summary>
        public static string GetTagColorFromDisplayName(string displayName)
        {
            int colorIndex = 0;

            if (!string.IsNullOrEmpty(displayName))
            {
                int wordSum = 0;
                for (int i = displayName.Length - 1; i >= 0; i--)
                {
                    char c = displayName[i];
                    int shift = i % 8;
                    // A char fits in 16 bits and the shifts stay below 8, so each term and the XOR
                    // stay non-negative, and the modulo never produces a negative index.
                    wordSum ^= (c << shift) + (c >> (8 - shift));
                }

                colorIndex = wordSum % colorSwatches.Count();
            }

            return colorSwatches[colorIndex];
        }
    }
}
