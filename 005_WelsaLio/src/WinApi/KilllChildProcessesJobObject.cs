/*
 * Wraps a Windows job object whose processes are terminated once the last handle to the job
 * closes. The constructor creates the job and sets the kill-on-close limit. AssignProcess adds
 * processes to the job. Dispose releases the handle this class owns, which ends those processes
 * unless another handle to the job remains open.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.SafeHandles;
using WelsaLio.WinApi.Structs;

namespace WelsaLio.WinApi
{
    public sealed class KilllChildProcessesJobObject : IDisposable
    {
        private readonly JobObjectSafeHandle _jobHandle;
        private bool disposedValue;

        public KilllChildProcessesJobObject()
        {
            SecurityAttributes sa = default;

            _jobHandle = Kernel32.CreateJobObject(sa, null);
            if (_jobHandle.IsInvalid)
            {
                // The parameterless Win32Exception takes its code from the last Win32 error set by
                // the failed call.
                throw new Win32Exception();
            }

            JobObjectExtendedLimitInformation info = default;
            // Only the kill-on-close flag is set; every other limit stays zero from default.
            info.BasicLimitInformation.LimitFlags = JobObjectLimit.KillOnJobClose;

            var status = Kernel32.SetInformationJobObject(_jobHandle, JobObjectInfoClass.ExtendedLimitInformation, info);
            if (!status)
            {
                throw new Win32Exception();
            }
        }

        public void AssignProcess(Process p)
        {
            var isSuccessful = Kernel32.AssignProcessToJobObject(_jobHandle, p.Handle);
            if (!isSuccessful)
            {
                throw new Win32Exception();
            }
        }
        #region IDisposable Support
        private void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Disposing the handle closes the job, which applies the kill-on-close limit.
                    _jobHandle.Dispose();
                }
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
