using System;

namespace BrataNia.Client.Sync.Configuration
{
    /// <summary>
    /// A dotted application version ("1.2.3.4") that compares part by part; missing parts count as 0.
    /// </summary>
    public class AppVersion : IComparable<AppVersion>
    {
        private readonly Version _version;

        private AppVersion(Version version)
        {
            _version = version;
        }

        public static AppVersion Parse(string version)
        {
            if (string.IsNullOrWhiteSpace(version))
            {
                throw new ArgumentException("version is empty", nameof(version));
            }
            var parts = version.Trim().Split('.');
            var numbers = new int[4];
            for (var i = 0; i < parts.Length && i < 4; i++)
            {
                numbers[i] = int.Parse(parts[i]);
            }
            return new AppVersion(new Version(numbers[0], numbers[1], numbers[2], numbers[3]));
        }

        public int CompareTo(AppVersion other)
        {
            return other == null ? 1 : _version.CompareTo(other._version);
        }

        public static bool operator <(AppVersion left, AppVersion right)
        {
            return Compare(left, right) < 0;
        }

        public static bool operator >(AppVersion left, AppVersion right)
        {
            return Compare(left, right) > 0;
        }

        public static bool operator <=(AppVersion left, AppVersion right)
        {
            return Compare(left, right) <= 0;
        }

        public static bool operator >=(AppVersion left, AppVersion right)
        {
            return Compare(left, right) >= 0;
        }

        private static int Compare(AppVersion left, AppVersion right)
        {
            if (ReferenceEquals(left, null)) return ReferenceEquals(right, null) ? 0 : -1;
            return left.CompareTo(right);
        }

        public override string ToString()
        {
            return _version.ToString();
        }
    }
}
