/*
 * Wraps the Windows GetUserNameW call so callers get the current thread's user name as a string,
 * or an empty string when the native call reports failure.
 */
using System.Runtime.InteropServices;

namespace WelsaLio.WinApi
{
    /// <summary>
    /// Wrapper class for advapi32.dll
    /// </summary>
    public static class AdvApi32
    {
        [DllImport("advapi32.dll", EntryPoint = "GetUserNameW", SetLastError = true, CharSet = CharSet.Unicode, ExactSpelling = true)]
        private static extern bool GetUserNameNative(
            [Out] [MarshalAs(UnmanagedType.LPWStr)] System.Text.StringBuilder buffer,
            ref long size);

        /// <summary>
        /// Gets the user name of the current thread.
        /// </summary>
        public static string GetUserName()
        {
            string result = string.Empty;
            var sb = new System.Text.StringBuilder(250);
            // Starts equal to the 250-character capacity given to the StringBuilder, so the native
            // call knows how much it may write.
            long lpnSize = 250;
            if (GetUserNameNative(sb, ref lpnSize))
            {
                result = sb.ToString();
            }
            return result;
        }
    }
}
