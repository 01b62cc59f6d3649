namespace WelsaLio.External
{
    /// <summary>
    /// Provides information of worker process restart event.
    /// </summary>
    public sealed class WorkerProcessRestartEventArgs : WorkerProcessReportEventArgs
    {
        /// <summary>
        /// Creates a <see cref="WorkerProcessRestartEventArgs"/> instance.
        /// </summary>
        public WorkerProcessRestartEventArgs() { }
    }
}
