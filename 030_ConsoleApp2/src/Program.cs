/*
 * Starts a location watcher and polls every 100 ms until the status handler or the timeout sets a
 * result, then prints it with coordinates as one JSON-style line. The handler and the loop share
 * the static Response.
 */
using System;
using System.Device.Location;
using System.Threading;

namespace ConsoleApp2
{
    class Program
    {
        static GeoCoordinateWatcher _geoCoordinateWatcher;
        static Response _response;

        static void Main(string[] args)
        {
            _response = new Response();
            _geoCoordinateWatcher = new GeoCoordinateWatcher(GeoPositionAccuracy.Default);
            _geoCoordinateWatcher.StatusChanged += GeoCoordinateWatcher_StatusChanged;
            _geoCoordinateWatcher.MovementThreshold = 50; 
            _geoCoordinateWatcher.Start();
        
            var timeout = TimeSpan.FromSeconds(3);
            // Counts only sleep time: after 31 sleeps timePassed is 3100, above 3000, so "Timed
            // out" is set and printed next pass with coordinates 0,0.
            double timePassed = 0;
            while (true)
            {
                if (_response.Result != string.Empty)
                {
                    // Invariant formatting keeps '.' as the decimal separator whatever the
                    // culture, so the numbers stay valid JSON.
                    Console.WriteLine(FormattableString.Invariant($"{{ \"Result\":\"{_response.Result}\",\"Location\":{{ \"Latitude\":{_response.Location.Latitude},\"Longitude\":{_response.Location.Longitude} }} }}"));
                    break;
                }
                //timeout logic
                if (timePassed > timeout.TotalMilliseconds)
                    _response.Result = "Timed out";

                Thread.Sleep(100);
                timePassed += 100;
            }
        }

        /// <summary>
        /// Only Ready copies coordinates; other statuses with granted permission leave Result
        /// empty, so polling continues.
        /// </summary>
        private static void GeoCoordinateWatcher_StatusChanged(object sender, GeoPositionStatusChangedEventArgs e)
        {
            if (e.Status == GeoPositionStatus.Ready)
            {
                _response.Result = "Success";
                _response.Location.Latitude = _geoCoordinateWatcher.Position.Location.Latitude;
                _response.Location.Longitude = _geoCoordinateWatcher.Position.Location.Longitude;
            }
            else if (_geoCoordinateWatcher.Permission == GeoPositionPermission.Denied)
            {
                _response.Result = "Denied";
            }
            else if (_geoCoordinateWatcher.Permission == GeoPositionPermission.Unknown)
            {
                _response.Result = "Unknown";
            }
        }

        private class Response
        {
            /// <summary>
            /// An empty string means no result yet; the polling loop stops on any other value.
            /// </summary>
            public string Result = "";
            public Location Location = new Location();
        }

        public class Location
        {
            public double Latitude = 0;
            public double Longitude = 0;
        }
    }
}
