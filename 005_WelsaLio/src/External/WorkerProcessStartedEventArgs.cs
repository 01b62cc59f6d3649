namespace WelsaLio.External
{
    /// <summary>
    /// Provides Process ID of a worker process.
    /// </summary>
    public sealed class WorkerProcessStartedEventArgs : WorkerProcessReportEventArgs
    {
        /// <summary>
        /// Stored exactly as given; the constructor does no range check, so zero or negative IDs
        /// pass through unchanged.
        /// </summary>
        private readonly int pid;
        /// <summary>
        /// PID of the associated worker process.
        /// </summary>
        public int PID
        {
            get
            {
                return pid;
            }
        }
        
        /// <summary>
        /// Creates a new <see cref="WorkerProcessStartedEventArgs"/>
        /// instance.
        /// </summary>
        /// <param name="pID">
        /// Process ID of the associated worker process.
        /// </param>
        public WorkerProcessStartedEventArgs(
            int pID)
        {
            pid = pID;
        }
    }
}
