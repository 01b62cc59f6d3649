/*
 * Holds the fixed error texts for a pipe completed too early and for a payload length out of
 * range.
 */
namespace WelsaLio.Extensions
{
    public static partial class PipeReaderExtensions
    {
        private const string EndOfStreamError = "The pipe was completed before the expected data was read.";
        private const string ErrorWhileReadPayload = "The payload length read from the pipe is out of range.";
    }
}
