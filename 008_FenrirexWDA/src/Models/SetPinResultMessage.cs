/*
 * Success flag and optional message from a PIN change; a null Message is logged as empty.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class SetPinResultMessage
{
    public bool Result { get; set; }
    public string Message { get; set; }

    public override string ToString() => $"{"SetPinResultMessage"} (Result: {Result}, Message {Message ?? ""})";
}
