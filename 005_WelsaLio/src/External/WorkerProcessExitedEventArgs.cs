namespace WelsaLio.External
{
    /// <summary>
    /// Provides exit code of a worker process.
    /// </summary>
    public class WorkerProcessExitedEventArgs : WorkerProcessReportEventArgs
    {
        private readonly int exitCode;
        /// <summary>
        /// Exit code of the associated worker process.
        /// </summary>
        public int ExitCode
        {
            get
            {
                return exitCode;
            }
        }

        /// <summary>
        /// Not readonly because SetFromUser can change the flag after construction; it is internal,
        /// so only this assembly can reassign the exit source.
        /// </summary>
        private bool fromUser;
        /// <summary>
        /// Creates a new <see cref="WorkerProcessExitedEventArgs"/> instance.
        /// </summary>
        /// <param name="exitCode">Exit code of the associated worker process.</param>
        /// <param name="fromUser">If the source of the exited is from user request.</param>
        public WorkerProcessExitedEventArgs(int exitCode, bool fromUser)
        {
            this.exitCode = exitCode;
            // Goes through the same setter used for later reassignment, so both paths store the
            // flag the same way.
            SetFromUser(fromUser);
        }
        
        /// <summary>
        /// If the exited is by user request.
        /// </summary>
        public bool FromUser
        {
            get
            {
                return fromUser;
            }
        }

        /// <summary>
        /// Sets the exit source.
        /// </summary>
        /// <param name="value">Value to be set.</param>
        internal void SetFromUser(bool value)
        {
            fromUser = value;
        }
    }
}
