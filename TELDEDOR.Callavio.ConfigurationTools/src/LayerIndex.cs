/*
 * Numbers configuration layers from 0 to 16, with 65535 marking an invalid index.
 */
namespace TELDEDOR.Callavio.ConfigurationTools
{
    /// <summary>
    /// Configuration Framework Layer
    /// </summary>
    public enum LayerIndex : int
    {
        Invalid = ushort.MaxValue,
        Defaults = 0,
        Minimum = 1,
        Maximum = 15,
        AllCombined = 16
    }
}
