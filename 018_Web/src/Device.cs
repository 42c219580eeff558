/// <summary>
/// Describes one token device: whether it is enabled, its type and its identifier.
/// </summary>
public class Device
{
    public Device()
    {
    }

    public bool Enabled;
    public string TokenType;
    public string TokenID;
}
