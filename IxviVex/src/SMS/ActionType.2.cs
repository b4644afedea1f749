/*
 * Internal enum of four SMS action kinds, numbered zero through three.
 */
using IxviVex;

namespace IxviVex.SMS
{
    internal enum ActionType
    {
        Send = 0,
        Alert = 1,
        Reply = 2,
        Error = 3
    }

}
