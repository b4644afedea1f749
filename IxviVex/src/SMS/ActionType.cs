/*
 * Lists four action kinds, valued zero through three in declared order, visible only inside this
 * assembly.
 */
namespace IxviVex.SMS
{
    internal enum ActionType
    {
        Send,
        Alert,
        Reply,
        Error
    }
}
