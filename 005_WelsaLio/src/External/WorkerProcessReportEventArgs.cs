using System;

namespace WelsaLio.External
{
    /// <summary>
    /// Provides information of worker process report.
    /// </summary>
    public abstract class WorkerProcessReportEventArgs : EventArgs
    {
        /// <summary>
        /// Parameterless constructor with no initialization.
        /// </summary>
        protected WorkerProcessReportEventArgs()
        {
            
        }
    }
}
