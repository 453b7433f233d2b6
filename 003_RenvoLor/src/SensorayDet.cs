/*
 * Collects the device paths of video input devices whose friendly name matches the capture name of
 * the requested Sensoray board. Every enumerated device entry is disposed in the finally block, so
 * only path strings leave the method.
 */
using DirectShowLib;
using System.Collections.Generic;
using System.Linq;

namespace RenvoLor
{
    public class SensorayDet
    {
        public enum BoardType : int
        {
            S2253 = 0,
            S2263 = 1
        }

        public static List<string> GetDevices(BoardType type)
        {
            DsDevice[] devices = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice);
            List<string> ret = new List<string>();
            try
            {
                switch (type)
                {
                    case BoardType.S2253:
                        // The name compare is exact and case-sensitive; no match, or an unknown
                        // board value, returns an empty list rather than null.
                        foreach (DsDevice device in devices.ToList().FindAll(x => x.Name == "Sensoray 2253 Capture B"))
                            ret.Add(device.DevicePath);
                        break;
                    case BoardType.S2263:
                        foreach (DsDevice device in devices.ToList().FindAll(x => x.Name == "Sensoray Model 2263 Video"))
                            ret.Add(device.DevicePath);
                        break;
                }
            }
            finally
            {
                foreach (DsDevice device in devices)
                {
                    device.Dispose();
                }
            }
            return ret;
        }
    }
}
