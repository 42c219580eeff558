/*
 * Device list reply; the constructor starts with an empty array, so Devices.Length can be read
 * before any device is set.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class DevicesMessage
{
    public DeviceInfo[] Devices { get; set; }

    public DevicesMessage()
    {
        Devices = new DeviceInfo[0];
    }

    public override string ToString()
    {
        return $"{"DevicesMessage"} with {Devices.Length} devices";
    }
}
