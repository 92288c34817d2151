/*
 * Defines four outcome values for checking a database's product and version.
 */
namespace Warehouse.SummerCartSynchronization
{
    internal enum ValidateDB
    {
        Unknown,
        DifferentVersion,
        DifferentProduct,
        Correct
    }
}
