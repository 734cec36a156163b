/*
 * Returns a color for an item index, preferring colors not yet assigned and cycling through the
 * candidates by index.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.ConditionalFields
{
    public class ColorGenerator
    {
        static List<int> colors = new List<int> { 255, 65535, 32768, 39423, 52377, 52479, 65280, 6723891, 8388608, 8388736, 8421376, 10053222, 128, 13408767, 13421619, 16711680, 16711935 };

        public static int GetColor(int index, List<int> assignedColors)
        {
            if (assignedColors == null)
            {
                assignedColors = new List<int>();
            }

            var availableCollection = colors.Except(assignedColors).ToList();
            // When every color is taken, the full list is reused. Example: with three free colors,
            // index 4 picks position 1.
            var source = availableCollection.Count > 0 ? availableCollection : colors;
            return source[index % source.Count];
        }
    }
}
