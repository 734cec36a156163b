// Stand-in for System.Device's location watcher (Mono has no System.Device), with only the members
// 030_ConsoleApp2 calls. The device is a plain one: its position comes from the environment variable
// GEO_POSITION as "latitude,longitude" (invariant culture, e.g. "51.5,-0.12"). With a position, Start
// reports Ready; without one the device has no data (NoData), so a caller waiting for Ready times out.
using System.Globalization;

namespace System.Device.Location
{
    public enum GeoPositionAccuracy { Default, High }

    public enum GeoPositionStatus { Ready, Initializing, NoData, Disabled }

    public enum GeoPositionPermission { Unknown, Granted, Denied }

    public class GeoCoordinate
    {
        public static readonly GeoCoordinate Unknown = new GeoCoordinate(double.NaN, double.NaN);

        public GeoCoordinate(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; }
        public double Longitude { get; }
    }

    public class GeoPosition<T>
    {
        public GeoPosition(T location) { Location = location; }

        public T Location { get; }
    }

    public class GeoPositionStatusChangedEventArgs : EventArgs
    {
        public GeoPositionStatusChangedEventArgs(GeoPositionStatus status) { Status = status; }

        public GeoPositionStatus Status { get; }
    }

    public class GeoCoordinateWatcher
    {
        public GeoCoordinateWatcher(GeoPositionAccuracy desiredAccuracy) { }

        public event EventHandler<GeoPositionStatusChangedEventArgs> StatusChanged;

        public double MovementThreshold { get; set; }
        public GeoPositionPermission Permission { get; private set; } = GeoPositionPermission.Unknown;
        public GeoPosition<GeoCoordinate> Position { get; private set; } = new GeoPosition<GeoCoordinate>(GeoCoordinate.Unknown);

        public void Start()
        {
            Permission = GeoPositionPermission.Granted;
            string[] parts = (Environment.GetEnvironmentVariable("GEO_POSITION") ?? "").Split(',');
            if (parts.Length == 2
                && double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double latitude)
                && double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double longitude))
            {
                Position = new GeoPosition<GeoCoordinate>(new GeoCoordinate(latitude, longitude));
                StatusChanged?.Invoke(this, new GeoPositionStatusChangedEventArgs(GeoPositionStatus.Ready));
            }
            else
            {
                StatusChanged?.Invoke(this, new GeoPositionStatusChangedEventArgs(GeoPositionStatus.NoData));
            }
        }
    }
}
