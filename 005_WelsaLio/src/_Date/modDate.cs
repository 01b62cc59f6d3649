namespace WelsaLio._Date
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modDate
    {
        /// <summary>
        /// Milliseconds gone by since the given time (UTC, or local when its Kind says so).
        /// </summary>
        public static long _ElapsedMilliseconds(DateTime Start)
        {
            DateTime now = Start.Kind == DateTimeKind.Local ? DateTime.Now : DateTime.UtcNow;
            return (long)(now - Start).TotalMilliseconds;
        }
    }
}
