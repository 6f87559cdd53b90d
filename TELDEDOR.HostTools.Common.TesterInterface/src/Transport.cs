namespace TELDEDOR.HostTools.Common.Transport
{
    /// <summary>
    /// Kinds of host transport; the number is the transport type code that the test engine's
    /// open call takes.
    /// </summary>
    public enum TransportTypes
    {
        TYPE_BCSP = 1,
        TYPE_USB = 2,
        TYPE_H4 = 4,
        TYPE_SPI = 8,
        TYPE_DEBUG_TRANS = 16
    }

    /// <summary>
    /// The host's transport to the device: the port shown to the user, the option string handed
    /// to the test engine, its type and baud rate.
    /// </summary>
    public interface ITransport
    {
        string Port { get; }
        string Trans { get; }
        TransportTypes Type { get; }
        uint BaudRate { get; }
    }
}
