using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace WelsaLio.External
{
    /// <summary>
    /// Details of a worker process startup.
    /// </summary>
    public readonly struct WorkerProcessStartup : IEquatable<WorkerProcessStartup>
    {
        private readonly string application;
        /// <summary>
        /// Path to the Worker application.
        /// </summary>
        public string Application
        {
            get
            {
                return application;
            }
        }
        
        private readonly string applicationName;
        /// <summary>
        /// Worker application name.
        /// </summary>
        public string ApplicationName
        {
            get
            {
                return applicationName;
            }
        }
        
        private readonly string arguments;
        /// <summary>
        /// Worker application startup arguments.
        /// </summary>
        public string Arguments
        {
            get
            {
                return arguments;
            }
        }
        
        private readonly ProcessWindowStyle windowStyle;
        /// <summary>
        /// Worker application window style.
        /// </summary>
        public ProcessWindowStyle WindowStyle
        {
            get
            {
                return windowStyle;
            }
        }
        
        private readonly bool restartOnExecutionError;
        /// <summary>
        /// Whether the worker application will restart if the startup encountered an error.
        /// </summary>
        public bool RestartOnExecutionError
        {
            get
            {
                return restartOnExecutionError;
            }
        }
        /// <summary>
        /// Creates a new instance of <see cref="WorkerProcessStartup"/> structure.
        /// </summary>
        /// <param name="application">
        /// Path to the Worker application.
        /// </param>
        public WorkerProcessStartup(
            string application) : this(application, string.Empty, ProcessWindowStyle.Hidden, true)
        {
            
        }

        /// <summary>
        /// Creates a new instance of <see cref="WorkerProcessStartup"/> structure.
        /// </summary>
        /// <param name="application">
        /// Path to the Worker application.
        /// </param>
        /// <param name="arguments">
        /// Worker application startup arguments.
        /// </param>
        public WorkerProcessStartup(
            string application,
            string arguments) :
                this(application, arguments ?? string.Empty, ProcessWindowStyle.Hidden, true)
        {
            
        }

        /// <summary>
        /// Creates a new instance of <see cref="WorkerProcessStartup"/>
        /// structure.
        /// </summary>
        /// <param name="application">
        /// Path to the Worker application.
        /// </param>
        /// <param name="arguments">
        /// Worker application startup arguments.
        /// </param>
        public WorkerProcessStartup(
            string application,
            string[] arguments) :
                this(application, string.Join(" ", arguments))
        {
            
        }
        
        /// <summary>
        /// Creates a new instance of <see cref="WorkerProcessStartup"/> structure.
        /// </summary>
        /// <param name="application">
        /// Path to the Worker application.
        /// </param>
        /// <param name="arguments">
        /// Worker application startup arguments.
        /// </param>
        /// <param name="style">
        /// Worker application window style.
        /// </param>
        /// <param name="restartOnExecError">
        /// Whether the worker application will restart if the startup encountered
        /// an error.
        /// </param>
        public WorkerProcessStartup(
            string application,
            string arguments,
            ProcessWindowStyle style,
            bool restartOnExecError)
        {
            this.application = application;
            // Derived from the path, e.g. "C:\tools\worker.exe" gives "worker". A null path gives
            // a null name.
            applicationName = Path.GetFileNameWithoutExtension(application);
            // Every constructor turns null into an empty string, so a null and an empty argument
            // list compare equal. Only default(WorkerProcessStartup) still holds null here.
            this.arguments = arguments ?? string.Empty;
            windowStyle = style;
            restartOnExecutionError = restartOnExecError;
        }

        /// <inheritdoc />
        public override bool Equals(object obj)
        {
            // A null or a boxed value of any other type gives false.
            if(obj is WorkerProcessStartup startup)
                return Equals(startup);

            return false;
        }

        /// <inheritdoc />
        public bool Equals(WorkerProcessStartup other)
        {
            // Only path, name and arguments take part. Two startups that differ only in
            // WindowStyle or RestartOnExecutionError compare equal. The string comparison is
            // ordinal and case-sensitive.
            return
                Application == other.Application &&
                ApplicationName == other.ApplicationName &&
                Arguments == other.Arguments;
        }
        
        /// <inheritdoc />
        public override int GetHashCode()
        {
            // Mixes the same three fields Equals compares, so equal values always hash alike. Keep
            // both lists in step when adding a field. The multiplications may overflow and wrap in
            // the default unchecked context. Null strings hash to zero, so the default struct
            // hashes without throwing.
            int hashCode = -1886881846;
            hashCode = hashCode * -1521134295 +
                       EqualityComparer<string>.Default.GetHashCode(Application);
            hashCode = hashCode * -1521134295 +
                       EqualityComparer<string>.Default.GetHashCode(ApplicationName);
            hashCode = hashCode * -1521134295 +
                       EqualityComparer<string>.Default.GetHashCode(Arguments);
            return hashCode;
        }
        
        /// <summary>
        /// Determines whether two specified Structure have the same value.
        /// </summary>
        public static bool operator ==(WorkerProcessStartup left, WorkerProcessStartup right)
        {
            return left.Equals(right);
        }

        /// <summary>
        /// Determines whether two specified Structure have different values.
        /// </summary>
        public static bool operator !=(WorkerProcessStartup left, WorkerProcessStartup right)
        {
            // Defined through == so both operators and Equals always agree.
            return !(left == right);
        }
    }
}
