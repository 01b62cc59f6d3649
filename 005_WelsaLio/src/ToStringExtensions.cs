/*
 * Renders a FaultCode's name and its sender and receiver flags as one string, or returns an empty
 * string for a null code.
 */
using System.ServiceModel;
using System.Runtime.CompilerServices;

namespace WelsaLio
{
    public static class ToStringExtensions
    {
        public static string ToStringExtended(this FaultCode code)
        {
            if (code is null)
            {
                return string.Empty;
            }

            return $"{code.Name},SenderFault:{code.IsSenderFault},ReceiverFault:{code.IsReceiverFault}";
        }
    }
}
