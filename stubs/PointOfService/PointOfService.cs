// Stand-in for POS for .NET (Microsoft.PointOfService), the Windows SDK that finds and drives
// receipt printers and cash drawers through their makers' service objects. No such device or
// service object exists on this machine: PosExplorer finds no devices, so GetDevice answers
// null and the project's own "no device" paths run. The device classes stay abstract, as in the
// SDK, with only the members the project calls.
using System;
using System.Collections.Generic;

namespace Microsoft.PointOfService
{
    public static class DeviceType
    {
        public const string CashDrawer = "CashDrawer";
        public const string PosPrinter = "PosPrinter";
        public const string LineDisplay = "LineDisplay";
        public const string Scanner = "Scanner";
    }

    public enum PrinterStation { None = 0, Journal = 1, Receipt = 2, Slip = 4 }

    public enum BarCodeSymbology
    {
        Upca = 101, Upce = 102, EanJan8 = 103, EanJan13 = 104, Code39 = 108, Code128 = 110,
        Pdf417 = 201, Maxicode = 202, DataMatrix = 203, QRCode = 204, Qr = QRCode
    }

    public enum BarCodeTextPosition { None = -11, Above = -12, Below = -13 }

    public enum PrinterLogoLocation { Top = 1, Bottom = 2 }

    public enum MapMode { Dots = 1, Twips = 2, English = 3, Metric = 4 }

    public enum Rotation { Normal = 1, Right90 = 257, Left90 = 258, Rotate180 = 259 }

    public class DeviceInfo
    {
        public DeviceInfo(string type, string serviceObjectName, string[] logicalNames)
        {
            Type = type;
            ServiceObjectName = serviceObjectName;
            LogicalNames = logicalNames ?? new string[0];
        }

        public string Type { get; }
        public string ServiceObjectName { get; }
        public string[] LogicalNames { get; }
        public string Description { get; set; }
    }

    public class StatusUpdateEventArgs : EventArgs
    {
        public StatusUpdateEventArgs(int status)
        {
            Status = status;
        }

        public int Status { get; }
    }

    public delegate void StatusUpdateEventHandler(object sender, StatusUpdateEventArgs e);

    public class PosException : Exception
    {
        public PosException(string message) : base(message)
        {
        }
    }

    /// <summary>Finds the POS devices installed on this machine: here there are none.</summary>
    public class PosExplorer
    {
        private readonly List<DeviceInfo> _devices = new List<DeviceInfo>();

        public void Refresh()
        {
            _devices.Clear();
        }

        public IList<DeviceInfo> GetDevices(string type)
        {
            return _devices.FindAll(d => d.Type == type);
        }

        /// <summary>The first device of the type, or null when none is installed.</summary>
        public DeviceInfo GetDevice(string type)
        {
            return _devices.Find(d => d.Type == type);
        }

        /// <summary>The device of the type with the logical name, or null when none is installed.</summary>
        public DeviceInfo GetDevice(string type, string logicalName)
        {
            return _devices.Find(d => d.Type == type && Array.IndexOf(d.LogicalNames, logicalName) >= 0);
        }

        public PosDevice CreateInstance(DeviceInfo device)
        {
            if (device == null) throw new ArgumentNullException(nameof(device));
            throw new PosException("No service object is installed for " + device.ServiceObjectName);
        }
    }

    public abstract class PosDevice
    {
        public abstract void Open();
        public abstract void Close();
        public abstract void Claim(int timeout);
        public abstract void Release();
        public abstract bool DeviceEnabled { get; set; }
    }

    public abstract class PosCommon : PosDevice
    {
        public event StatusUpdateEventHandler StatusUpdateEvent;

        protected void OnStatusUpdateEvent(StatusUpdateEventArgs e)
        {
            StatusUpdateEvent?.Invoke(this, e);
        }
    }

    public abstract class CashDrawer : PosCommon
    {
        public abstract bool CapStatus { get; }
        public abstract bool DrawerOpened { get; }
        public abstract void OpenDrawer();
    }

    public abstract class PosPrinter : PosCommon
    {
        public const int PrinterBarCodeCenter = -2;
        public const int PrinterBarCodeLeft = -1;
        public const int PrinterBarCodeRight = -3;
        public const int PrinterBitmapCenter = -2;
        public const int PrinterBitmapLeft = -1;
        public const int PrinterBitmapRight = -3;

        public abstract int RecLineChars { get; set; }
        public abstract int RecLineHeight { get; set; }
        public abstract int RecLineWidth { get; }
        public abstract bool CapRecBarCode { get; }
        public abstract bool CapRecBitmap { get; }
        public abstract int CharacterSet { get; set; }
        public abstract int[] CharacterSetList { get; }
        public abstract MapMode MapMode { get; set; }
        public abstract Rotation[] RecBarCodeRotationList { get; }
        public abstract Rotation RotateSpecial { get; set; }

        public abstract void PrintNormal(PrinterStation station, string data);
        public abstract void PrintBarCode(PrinterStation station, string data, BarCodeSymbology symbology, int height, int width, int alignment, BarCodeTextPosition textPosition);
        public abstract void SetBitmap(int bitmapNumber, PrinterStation station, string fileName, int width, int alignment);
        public abstract void SetLogo(PrinterLogoLocation location, string data);
    }
}
