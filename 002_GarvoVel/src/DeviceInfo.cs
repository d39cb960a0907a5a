/// <summary>
/// Holds five descriptive strings for one device; nothing here sets them.
/// </summary>
public struct DeviceInfo
{
    public string SSID;
    public string MacAdrs;
    public string Mode;
    public string Version;
    public string IPAdrs;
}
