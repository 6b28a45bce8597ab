/*
 * Lists dialog outcomes; the values skip 5, so they aren't contiguous.
 */
namespace ObleVex.Code
{
    internal enum DialogResult
    {
        None = 0,
        Ok = 1,
        Cancel = 2,
        Abort = 3,
        Retry = 4,
        Yes = 6,
        No = 7
    }
}
