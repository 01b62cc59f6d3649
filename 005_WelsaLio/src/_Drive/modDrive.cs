/*
 * Drive helpers that do not throw. One rewrites a path on a mapped network drive into its UNC form
 * through the Windows networking API, and two report a drive's total and free bytes, returning 0
 * on any error.
 */
using System;
using System.Text;

namespace WelsaLio._Drive
{
    public static class modDrive
    {
        //---建立sDrive取得路徑的UNC格式 
        [System.Runtime.InteropServices.DllImport("mpr.dll")]
        private static extern int WNetGetConnection(string sLocalName, System.Text.StringBuilder sRemoteName, ref int iBufferSize);

        public static string _ToUNC(string Drive)
        {
            string result = Drive;
            try
            {
                // The root runs up to and including the first separator, e.g. Z:\ for
                // Z:\docs\a.txt. With no separator, IndexOf gives -1, the root is empty and the
                // path comes back unchanged.
                var root = Drive.Substring(0, Drive.IndexOf(System.IO.Path.DirectorySeparatorChar) + 1);
                if (!string.IsNullOrEmpty(root))
                {
                    var dj = new System.IO.DriveInfo(root);
                    if (dj.DriveType == System.IO.DriveType.Network)
                    {
                        var buffer = new System.Text.StringBuilder(259);
                        int status;
                        int size = buffer.Capacity;
                        // The drive is passed without its trailing separator. A nonzero status,
                        // such as for a remote name longer than the buffer, leaves the path as
                        // given.
                        status = WNetGetConnection(root.TrimEnd(System.IO.Path.DirectorySeparatorChar), buffer, ref size);
                        if (status == 0)
                        {
                            // Keeps the separator after the drive letter, so with Z: mapped to
                            // \\host\share the example becomes \\host\share\docs\a.txt.
                            result = buffer.ToString() + Drive.Substring(root.Length - 1);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        public static long _SpaceTotal(string Drive)
        {
            System.IO.DriveInfo info = null;
            try
            {
                info = new System.IO.DriveInfo(Drive);
                return info.TotalSize;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        public static long _SpaceFree(string Drive)
        {
            System.IO.DriveInfo info = null;
            try
            {
                info = new System.IO.DriveInfo(Drive);
                return info.AvailableFreeSpace;
            }
            catch (Exception)
            {
                return 0;
            }
        }

    }
}
