namespace WelsaLio._Error
{
    /// <summary>
    /// The last exception a legacy module member caught; callers clear it before a call and read
    /// it after a failed one.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modError
    {
        public static Exception _Exception;
    }
}
