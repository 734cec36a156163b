/*
 * Wraps the Windows print spooler API for the installer. It adds and deletes local ports through
 * the local port monitor's XcvData interface, adds and deletes printers, enumerates ports,
 * printers and drivers, installs drivers from packages, and restarts the spooler service. Every
 * enumeration uses two calls. The first, with no buffer, must fail with ERROR_INSUFFICIENT_BUFFER
 * and report the needed size; the second fills unmanaged memory of that size, whose records are
 * copied out as structs. Failures surface as Win32Exception carrying the API status or the last
 * Win32 error.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text;

namespace NorvoRa.PrinterInstall
{
    static class Winspool
    {
        /// <summary>
        /// Access requested when opening the port monitor handle for port commands.
        /// </summary>
        const int PRINTER_SERVER_ACCESS = 1;
        /// <summary>
        /// Access requested when opening a printer by name in order to delete it.
        /// </summary>
        const int PRINTER_ALL_ACCESS = 983052;
        const int ERROR_INSUFFICIENT_BUFFER = 122;
        const int ERROR_ALREADY_EXISTS = 183;
        /// <summary>
        /// The only attribute set on printers created by AddPrinter.
        /// </summary>
        const int PRINTER_ATTRIBUTE_QUEUED = 0x00000001;

        #region Winspool COM

        /// <summary>
        /// Sends a named command with a raw input buffer to a port monitor handle. The final out
        /// parameter receives the monitor's own status, which is separate from the function's
        /// return value.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "XcvDataW", SetLastError = true)]
        static extern bool XcvData(
        IntPtr PrinterHandle,
        [MarshalAs(UnmanagedType.LPWStr)]string DataName,
        IntPtr InputData,
        uint InputDataBufferSize,
        IntPtr OutputData,
        uint OutputDataBufferSize,
        out uint BufferNeeded,
        out uint Status);

        /// <summary>
        /// Because PRINTER_DEFAULTS is a class, it is marshaled as a pointer to the structure. A
        /// zero return means failure.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "OpenPrinterA", SetLastError = true)]
        static extern int OpenPrinter(
        string PrinterName,
        ref IntPtr PrinterHandle,
        PRINTER_DEFAULTS PrinterDefaults);

        [DllImport("winspool.drv", EntryPoint = "ClosePrinter", SetLastError = true)]
        static extern int ClosePrinter(IntPtr PrinterHandle);

        /// <summary>
        /// A class with sequential layout, so it is passed by reference. Field order must match the
        /// native structure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        class PRINTER_DEFAULTS
        {
            public string DataType;
            public IntPtr DevMode;
            public int DesiredAccess;
        }

        [Flags]
        internal enum PortType
        {
            WRITE = 0x1,
            READ = 0x2,
            REDIRECTED = 0x4,
            NET_ATTACHED = 0x8
        }

        /// <summary>
        /// Field order and types must match the native layout, because EnumPorts reads each record
        /// with PtrToStructure at a stride of Marshal.SizeOf.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        internal struct PORT_INFO_2
        {
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Name;

            [MarshalAs(UnmanagedType.LPTStr)]
            public string MonitorName;

            [MarshalAs(UnmanagedType.LPTStr)]
            public string Description;
            public PortType Type;
            internal uint Reserved;
        }

        /// <summary>
        /// Strings follow CharSet.Auto, that is, wide strings on current Windows. All fields must
        /// stay in native order, since EnumPrinters steps through records by struct size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        internal struct PRINTER_INFO_2
        {
            public string ServerName;
            public string PrinterName;
            public string ShareName;
            public string PortName;
            public string DriverName;
            public string Comment;
            public string Location;
            public IntPtr DevMode;
            public string SepFile;
            public string PrintProcessor;
            public string Datatype;
            public string Parameters;
            public IntPtr SecurityDescriptor;
            public uint Attributes;
            public uint Priority;
            public uint DefaultPriority;
            public uint StartTime;
            public uint UntilTime;
            public uint Status;
            public uint Jobs;
            public uint AveragePPM;
        }

        [DllImport("winspool.drv", EntryPoint = "AddPrinter", CharSet = CharSet.Auto, SetLastError = true)]
        static extern IntPtr AddPrinter(string Name, uint Level, [In] ref PRINTER_INFO_2 PrinterInfo);

        [DllImport("winspool.drv", EntryPoint = "DeletePrinter", SetLastError = true)]
        static extern int DeletePrinter(IntPtr PrinterHandle);

        /// <summary>
        /// Only PRINTER_ENUM_LOCAL is passed in the shown calls. CONNECTIONS and FAVORITE share the
        /// same value.
        /// </summary>
        [Flags]
        enum PrinterEnumFlags
        {
            PRINTER_ENUM_DEFAULT = 0x00000001,
            PRINTER_ENUM_LOCAL = 0x00000002,
            PRINTER_ENUM_CONNECTIONS = 0x00000004,
            PRINTER_ENUM_FAVORITE = 0x00000004,
            PRINTER_ENUM_NAME = 0x00000008,
            PRINTER_ENUM_REMOTE = 0x00000010,
            PRINTER_ENUM_SHARED = 0x00000020,
            PRINTER_ENUM_NETWORK = 0x00000040,
            PRINTER_ENUM_EXPAND = 0x00004000,
            PRINTER_ENUM_CONTAINER = 0x00008000,
            PRINTER_ENUM_ICONMASK = 0x00ff0000,
            PRINTER_ENUM_ICON1 = 0x00010000,
            PRINTER_ENUM_ICON2 = 0x00020000,
            PRINTER_ENUM_ICON3 = 0x00040000,
            PRINTER_ENUM_ICON4 = 0x00080000,
            PRINTER_ENUM_ICON5 = 0x00100000,
            PRINTER_ENUM_ICON6 = 0x00200000,
            PRINTER_ENUM_ICON7 = 0x00400000,
            PRINTER_ENUM_ICON8 = 0x00800000,
            PRINTER_ENUM_HIDE = 0x01000000,
            PRINTER_ENUM_CATEGORY_ALL = 0x02000000,
            PRINTER_ENUM_CATEGORY_3D = 0x04000000
        }

        /// <summary>
        /// Called twice by EnumPrinterDrivers: first with a null buffer to get BufferNeeded, then
        /// with a buffer of that size.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "EnumPrinterDrivers", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool EnumPrinterDrivers(
        string Name,
        string Environment,
        uint Level,
        IntPtr DriverInfo,
        uint DriverInfoBufferSize,
        ref uint BufferNeeded,
        ref uint Returned);

        /// <summary>
        /// Called twice by EnumPorts: a size query with no buffer, then the real call.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "EnumPorts", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool EnumPorts(
        string Name,
        uint Level,
        IntPtr PortInfo,
        uint PortInfoBufferSize,
        ref uint BufferNeeded,
        ref uint Returned);

        /// <summary>
        /// Called twice by EnumPrinters. A successful first call with an empty buffer is treated as
        /// there being no printers.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "EnumPrinters", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool EnumPrinters(
        PrinterEnumFlags Flags,
        string Name,
        uint Level,
        IntPtr PrinterInfo,
        uint PrinterInfoBufferSize,
        ref uint BufferNeeded,
        ref uint Returned);

        /// <summary>
        /// Copies a driver package into the system store. outPath receives the stored INF path,
        /// which InstallPrinterDriver passes on.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "UploadPrinterDriverPackage", SetLastError = true)]
        private static extern int UploadPrinterDriverPackage(
            string server,
            string infPath,
            string environment,
            int flags,
            IntPtr hwnd,
            [Out] StringBuilder outPath,
            ref int bufferSize);

        /// <summary>
        /// Installs a driver by name. InstallWindowsPrinterDriver passes null for the INF path and
        /// relies on the name alone.
        /// </summary>
        [DllImport("winspool.drv", EntryPoint = "InstallPrinterDriverFromPackage", SetLastError = true)]
        private static extern int InstallPrinterDriverFromPackage(string server,
            string infPath,
            string DriverName,
            string Environment,
            int flags);

        #endregion

        /// <summary>
        /// Opens the local port monitor's handle and sends AddPort with the port name as a
        /// null-terminated UTF-16 buffer. The handle is closed and the buffer freed before any
        /// result is checked, so neither is leaked when the command fails.
        /// </summary>
        internal static void AddLocalPort(string portName)
        {
            var defaults = new PRINTER_DEFAULTS { DataType = null, DevMode = IntPtr.Zero, DesiredAccess = PRINTER_SERVER_ACCESS };
            var printerHandle = IntPtr.Zero;
            if (OpenPrinter(",XcvMonitor Local Port", ref printerHandle, defaults) == 0)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            // The terminator must be inside the buffer. The check avoids appending a second one
            // when the caller already did.
            if (!portName.EndsWith("\0"))
            {
                portName += '\0';
            }
            // Two bytes per UTF-16 char, terminator included. For example, a 20-character path
            // becomes 21 chars, giving a 42-byte buffer.
            uint inputDataSize = (uint)(portName.Length * 2);
            var inputPtr = Marshal.AllocHGlobal((int)inputDataSize);
            // Copies chars, not bytes: portName.Length chars fill exactly inputDataSize bytes.
            Marshal.Copy(portName.ToCharArray(), 0, inputPtr, portName.Length);
            uint a, b;
            
            bool ok = XcvData(printerHandle, "AddPort", inputPtr, inputDataSize, IntPtr.Zero, 0, out a, out b);
            ClosePrinter(printerHandle);
            Marshal.FreeHGlobal(inputPtr);
            // Failure has two layers: the call itself, reported through the last Win32 error, and
            // the monitor's status in b, checked next.
            if (!ok)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            // A port that already exists is the port the printer needs, so that status counts as success.
            if (b != 0 && b != ERROR_ALREADY_EXISTS)
            {
                throw new Win32Exception((int)b);
            }
        }

        /// <summary>
        /// Same protocol as AddLocalPort with the DeletePort command. Here any nonzero monitor
        /// status throws, including one for a missing port, so Setup checks LocalPortIsInstalled
        /// first.
        /// </summary>
        internal static void DeleteLocalPort(string portName)
        {
            var defaults = new PRINTER_DEFAULTS { DataType = null, DevMode = IntPtr.Zero, DesiredAccess = PRINTER_SERVER_ACCESS };
            var printerHandle = IntPtr.Zero;
            if (OpenPrinter(",XcvMonitor Local Port", ref printerHandle, defaults) == 0)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            if (!portName.EndsWith("\0"))
            {
                portName += '\0';
            }
            uint inputDataSize = (uint)(portName.Length * 2);
            var inputPtr = Marshal.AllocHGlobal((int)inputDataSize);
            Marshal.Copy(portName.ToCharArray(), 0, inputPtr, portName.Length);
            uint a, b;
            bool ok = XcvData(printerHandle, "DeletePort", inputPtr, inputDataSize, IntPtr.Zero, 0, out a, out b);
            ClosePrinter(printerHandle);
            Marshal.FreeHGlobal(inputPtr);
            if (!ok)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            if (b != 0)
            {
                throw new Win32Exception((int)b);
            }
        }

        /// <summary>
        /// Level 2 records for the local machine, selected by the null server name.
        /// </summary>
        internal static PORT_INFO_2[] EnumPorts()
        {
            uint pcbNeeded = 0;
            uint pcReturned = 0;

            // With a zero-size buffer the call must fail and set pcbNeeded. Success or any error
            // other than ERROR_INSUFFICIENT_BUFFER throws.
            if (EnumPorts(null, 2, IntPtr.Zero, 0, ref pcbNeeded, ref pcReturned))
            {
                throw new Exception("EnumPorts should fail!");
            }
            int hr = Marshal.GetLastWin32Error();

            if (hr != ERROR_INSUFFICIENT_BUFFER)
            {
                throw new Win32Exception(hr);
            }
            // pcbNeeded covers the record array plus the strings it points to. Reading pcReturned
            // records at struct-size stride therefore stays inside the buffer.
            var pPorts = Marshal.AllocHGlobal((int)pcbNeeded);

            if (EnumPorts(null, 2, pPorts, pcbNeeded, ref pcbNeeded, ref pcReturned))
            {
                var info = new PORT_INFO_2[pcReturned];
                long offset = pPorts.ToInt64();
                Type type = typeof(PORT_INFO_2);
                long increment = Marshal.SizeOf(type);

                for (int i = 0; i < pcReturned; i++)
                {
                    // PtrToStructure copies the string fields into managed strings, so the
                    // unmanaged buffer can be freed right after the loop.
                    info[i] = (PORT_INFO_2)Marshal.PtrToStructure(new IntPtr(offset), type);
                    offset += increment;
                }
                Marshal.FreeHGlobal(pPorts);
                return info;
            }

            throw new Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>
        /// Requires an exact, case-sensitive name and the description "Local Port". A port with the
        /// same name from another monitor does not count.
        /// </summary>
        internal static bool LocalPortIsInstalled(string PortName)
        {
            return EnumPorts().Where(x => x.Name == PortName && x.Description == "Local Port").Count() > 0;
        }

        /// <summary>
        /// Creates a queued level-2 printer on this machine using the winprint processor and the
        /// RAW datatype. The port and driver must already exist, which Setup.Install arranges
        /// before calling this.
        /// </summary>
        internal static void AddPrinter(string printerName, string portName, string driverName, string comment)
        {
            var printerInfo = new PRINTER_INFO_2
            {
                ServerName = null, //this machine
                PrinterName = printerName,
                ShareName = "",
                PortName = portName,
                DriverName = driverName,
                Comment = comment,
                Location = "",
                DevMode = new IntPtr(0),
                SepFile = "",
                PrintProcessor = "winprint",
                Datatype = "RAW",
                Parameters = "",
                SecurityDescriptor = new IntPtr(0),
                Attributes = PRINTER_ATTRIBUTE_QUEUED
            };

            var printerHandle = AddPrinter(null, 2, ref printerInfo);
            // A null handle means failure. On success the handle is only closed, and the printer
            // remains installed.
            if (printerHandle == IntPtr.Zero)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            ClosePrinter(printerHandle);
        }

        /// <summary>
        /// Opens the printer by name with full access, deletes it through that handle, then closes
        /// the handle. Opening fails and throws when the name is unknown.
        /// </summary>
        internal static void DeletePrinter(string printerName)
        {
            var defaults = new PRINTER_DEFAULTS { DataType = null, DevMode = IntPtr.Zero, DesiredAccess = PRINTER_ALL_ACCESS };
            var printerHandle = IntPtr.Zero;
            if (OpenPrinter(printerName, ref printerHandle, defaults) == 0)
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            DeletePrinter(printerHandle);
            ClosePrinter(printerHandle);
        }

        /// <summary>
        /// Same two-call pattern as EnumPorts, over local printers only. Here a successful first
        /// call means there are none, and an empty array is returned.
        /// </summary>
        internal static PRINTER_INFO_2[] EnumPrinters()
        {
            uint pcbNeeded = 0;
            uint pcReturned = 0;

            if (EnumPrinters(PrinterEnumFlags.PRINTER_ENUM_LOCAL, null, 2, IntPtr.Zero, 0, ref pcbNeeded, ref pcReturned))
            {
                return new PRINTER_INFO_2[0];
            }
            int hr = Marshal.GetLastWin32Error();

            if (hr != ERROR_INSUFFICIENT_BUFFER)
            {
                throw new Win32Exception(hr);
            }
            var pPrinters = Marshal.AllocHGlobal((int)pcbNeeded);

            if (EnumPrinters(PrinterEnumFlags.PRINTER_ENUM_LOCAL, null, 2, pPrinters, pcbNeeded, ref pcbNeeded, ref pcReturned))
            {
                var info = new PRINTER_INFO_2[pcReturned];
                long offset = pPrinters.ToInt64();
                Type type = typeof(PRINTER_INFO_2);
                long increment = Marshal.SizeOf(type);

                for (int i = 0; i < pcReturned; i++)
                {
                    info[i] = (PRINTER_INFO_2)Marshal.PtrToStructure(new IntPtr(offset), type);
                    offset += increment;
                }
                Marshal.FreeHGlobal(pPrinters);
                return info;
            }

            throw new Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>
        /// Exact, case-sensitive name match against local printers.
        /// </summary>
        internal static bool PrinterIsInstalled(string printerName)
        {
            return EnumPrinters().Where(x => x.PrinterName == printerName).Count() > 0;
        }

        /// <summary>
        /// The two private fields sit between string fields. They keep the layout in step with the
        /// native record, so the manufacturer and provider strings read from the right offsets.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        internal struct DRIVER_INFO_6
        {
            public uint Version;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Name;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Environment;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string DriverPath;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string DataFile;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string ConfigFile;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string HelpFile;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string DependentFiles;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string MonitorName;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string DefaultDataType;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string PreviousNames;
            private System.Runtime.InteropServices.ComTypes.FILETIME DriverDate;
            private ulong DriverVersion;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string ManufacturerName;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string ManufacturerURL;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string HardwareID;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string Provider;
        }

        /// <summary>
        /// Lists drivers on the local server for the default environment at level 6. Config uses
        /// this list to decide whether a driver install is needed.
        /// </summary>
        internal static DRIVER_INFO_6[] EnumPrinterDrivers()
        {
            uint pcbNeeded = 0;
            uint pcReturned = 0;

            if (EnumPrinterDrivers(null, null, 6, IntPtr.Zero, 0, ref pcbNeeded, ref pcReturned))
            {
                throw new Exception("EnumPrinters should fail!");
            }
            int hr = Marshal.GetLastWin32Error();

            if (hr != ERROR_INSUFFICIENT_BUFFER)
            {
                throw new Win32Exception(hr);
            }
            var pDrivers = Marshal.AllocHGlobal((int)pcbNeeded);

            if (EnumPrinterDrivers(null, null, 6, pDrivers, pcbNeeded, ref pcbNeeded, ref pcReturned))
            {
                var info = new DRIVER_INFO_6[pcReturned];
                long offset = pDrivers.ToInt64();
                Type type = typeof(DRIVER_INFO_6);
                long increment = Marshal.SizeOf(type);

                for (int i = 0; i < pcReturned; i++)
                {
                    info[i] = (DRIVER_INFO_6)Marshal.PtrToStructure(new IntPtr(offset), type);
                    offset += increment;
                }
                Marshal.FreeHGlobal(pDrivers);
                return info;
            }

            throw new Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>
        /// Exact, case-sensitive name match over EnumPrinterDrivers.
        /// </summary>
        internal static bool DriverIsInstalled(string DriverName)
        {
            return EnumPrinterDrivers().Where(x => x.Name == DriverName).Count() > 0;
        }

        /// <summary>
        /// Installs a driver already on the system, by name only. A nonzero return is thrown as the
        /// error code. Otherwise the last error is checked too, and both zero and
        /// ERROR_INSUFFICIENT_BUFFER count as success.
        /// </summary>
        internal static void InstallWindowsPrinterDriver(string DriverName)
        {
            int result = InstallPrinterDriverFromPackage(null, null, DriverName, null, 0);
            int hr = Marshal.GetLastWin32Error();
            if (result != 0)
            {
                throw new Win32Exception(result);
            }
            if (!(hr == ERROR_INSUFFICIENT_BUFFER) && hr != 0)
            {
                throw new Win32Exception(hr);
            }
        }

        /// <summary>
        /// Uploads the INF package to the driver store first, then installs the named driver from
        /// the stored path returned in outPath. Error handling after the install matches
        /// InstallWindowsPrinterDriver.
        /// </summary>
        internal static void InstallPrinterDriver(string InfPath,string DriverName)
        {
            IntPtr hwnd = new IntPtr();
            // Capacity in chars, passed by reference alongside the builder of the same size.
            int buffSz = 2048;
            var outPath = new StringBuilder(buffSz);
            int result = UploadPrinterDriverPackage(null, InfPath, null, 0, hwnd, outPath, ref buffSz);
            if (result != 0)
            {
                throw new Win32Exception(result);
            }
            result = InstallPrinterDriverFromPackage(null, outPath.ToString(), DriverName, null,0);
            int hr = Marshal.GetLastWin32Error();
            if (result != 0)
            {
                throw new Win32Exception(result);
            }
            if (!(hr == ERROR_INSUFFICIENT_BUFFER) && hr != 0)
            {
                throw new Win32Exception(hr);
            }
        }

        /// <summary>
        /// Stops the spooler if it is running and waits until it has stopped. A failure there is
        /// only logged. The finally block then starts the service and waits for Running, and
        /// exceptions from that step propagate to the caller.
        /// </summary>
        internal static void RestartSpooler()
        {
            var sc = new ServiceController("spooler");
            try
            {
                if (sc.Status == ServiceControllerStatus.Running)
                {
                    sc.Stop();
                }
                sc.WaitForStatus(ServiceControllerStatus.Stopped);
            }
            catch
            {
                InstallLog.LogEvent("Could not restart spooler.");
            }
            finally
            {
                sc.Start();
                sc.WaitForStatus(ServiceControllerStatus.Running);
            }
        }

    }
}
