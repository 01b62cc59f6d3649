/*
 * Checks whether a string resolves to a full path, treating null, blank or whitespace input and
 * any exception from resolution as invalid.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace WelsaLio.FileSystem40
{
    public static class Paths
    {
        public static bool IsPathValid(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return false;
            }

            try
            {
                string _ = Path.GetFullPath(path);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
