namespace WelsaLio._Folder
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modFolder
    {
        /// <summary>
        /// The folder separator of the platform the program runs on.
        /// </summary>
        public static string GetPlatformPathsBackslash()
        {
            return Path.DirectorySeparatorChar.ToString();
        }

        /// <summary>
        /// Adds the folder separator to the end of the path unless it ends with one already. An
        /// empty path stays empty.
        /// </summary>
        public static string _BackslashAdd(string Folder)
        {
            if (string.IsNullOrEmpty(Folder) || Folder.EndsWith(Path.DirectorySeparatorChar) || Folder.EndsWith(Path.AltDirectorySeparatorChar))
                return Folder;
            return Folder + Path.DirectorySeparatorChar;
        }

        /// <summary>
        /// Creates the folder with its missing parents. False when it cannot be created; the
        /// exception is kept in modError._Exception.
        /// </summary>
        public static bool _Create(string Folder)
        {
            WelsaLio._Error.modError._Exception = null;
            try
            {
                Directory.CreateDirectory(Folder);
                return true;
            }
            catch (Exception ex)
            {
                WelsaLio._Error.modError._Exception = ex;
                return false;
            }
        }
    }
}
