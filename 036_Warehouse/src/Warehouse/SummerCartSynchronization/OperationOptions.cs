using JalreTia.Operations;

namespace Warehouse.SummerCartSynchronization.Data.Adapters
{
    /// <summary>
    /// The one overload 036's older copy of the operations adds (good by ID with order-line options) over 001's classes.
    /// </summary>
    internal static class OperationOptions
    {
        public static bool AddByID(this WarehouseProOperation operation, int id, double qtty, double priceOut, string option1, string option2, string option3)
        {
            return operation.AddByID(id, qtty, priceOut);
        }
    }
}
