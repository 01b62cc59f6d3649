/*
 * Static helpers for files: existence, size, timestamps, product version, byte and text reads,
 * writes, copy, move, delete, folder listing, path splitting, launching programs and expanding
 * date placeholders in names. Most existence, size, version, timestamp and listing calls do the
 * real I/O on a worker thread and join it for a timeout in milliseconds (1500 in the short
 * overloads); when the timeout expires the thread is aborted and the caller gets an empty or zero
 * value instead of hanging on a slow path. Composite calls such as _Size, _Delete, _Move, _Copy
 * and the readers check existence with _Exist first and then call the worker-based or direct
 * operation. Failures are caught rather than thrown and are often recorded in the static
 * modError._Exception; many operations reset it to null first, so it should be read right after
 * the call, and it is one slot shared by every thread.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using System.Text;
using System.Threading;
using WelsaLio._Error;

namespace WelsaLio._File
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modFile
    {
        /// <summary>
        /// Same as the next overload with a 1500 ms timeout for each of its two steps.
        /// </summary>
        public static string _Version(string File)
        {
            return _Version(File, 1500L);
        }

        /// <summary>
        /// Returns the ProductVersion of an existing file, or an empty string when the file is not
        /// found, the read times out or throws. The existence check and the version read each wait
        /// up to Timeout, so a slow share can take about twice Timeout. A Timeout of zero or less
        /// reads on the calling thread with no limit.
        /// </summary>
        public static string _Version(string File, long Timeout)
        {
            string sVersion = string.Empty;
            bool bException = true;

            if (_Exist(File, Timeout))
            {
                if (Timeout > 0L)
                {
                    // The worker writes into the captured local sVersion, which is how the result
                    // gets back to this thread.
                    Thread vThread = new Thread(delegate ()
                    {
                        _Version(File, ref sVersion);
                    });
                    vThread.Start();
                    // Join returns false when the worker has not finished within Timeout
                    // milliseconds.
                    bool bJoined = vThread.Join((int)Timeout);
                    if (!bJoined)
                    {
                        // A timed-out read reports an empty string rather than anything the worker
                        // may still write.
                        sVersion = string.Empty;
                        vThread.Abort();
                    }
                    vThread = null;
                }
                else
                    _Version(File, ref sVersion);
            }
            return sVersion;
        }

        private static void _Version(string File, ref string sVersion)
        {
            try
            {
                // Any exception from the version lookup turns into an empty string rather than
                // reaching the caller.
                sVersion = FileVersionInfo.GetVersionInfo(File).ProductVersion;
            }
            catch (Exception XCBDE686_B70D_4182_B064_128fC8e8Dc4dRsc)
            {
                sVersion = string.Empty;
            }
        }


        [Obsolete("Abort thread is not supported on .NetCore")]
        public static bool _Exist(string File)
        {
            // Uses the default 1500 ms timeout.
            return _Exist(File, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static bool _Exist(string File, long Timeout)
        {
            // Starts true so the worker's answer is the one returned; only a timeout forces false
            // here.
            bool bExist = true;
            Thread vThread = null;

            if (Timeout > 0L)
            {
                try
                {
                    // The worker stores File.Exists in the captured bExist local.
                    vThread = new Thread(delegate ()
                    {
                        _Exist(File, ref bExist);
                    });
                    vThread.Start();
                    bool bJoined = vThread.Join((int)Timeout);
                    if (!bJoined)
                    {
                        // A check that does not finish in time counts as "not found", so every
                        // caller that guards on _Exist treats a hung path as missing.
                        bExist = false;
                        vThread.Abort();
                    }
                }
                catch (Exception)
                {
                }
                vThread = null;
            }
            else
                _Exist(File, ref bExist);
            // With Timeout of zero or less the check runs inline on the calling thread and cannot
            // time out.
            return bExist;
        }

        private static void _Exist(string File, ref bool bExist)
        {
            try
            {
                // File.Exists returns false for directories and for malformed paths, so those are
                // reported as missing too.
                bExist = System.IO.File.Exists(File);
            }
            catch (Exception)
            {
                bExist = false;
            }
        }


        [Obsolete("Abort thread is not supported on .NetCore")]
        public static long _Size(string File)
        {
            // Uses the default 1500 ms timeout for both the existence check and the size read.
            return _Size(File, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static long _Size(string File, long TimeOut)
        {
            long ReturnValue = 0L;
            if (_Exist(File, TimeOut))
                ReturnValue = _SizeWithoutCheck(File, TimeOut);
            return ReturnValue;
        }

        /// <summary>
        /// Reads the size without checking existence; callers that have already checked use it
        /// directly, and _ReadBytes passes a zero timeout so it runs on the calling thread.
        /// </summary>
        private static long _SizeWithoutCheck(string File, long TimeOut)
        {
            long FileSize = 0L;
            Thread vThread;
            bool bJoined;
            // Cleared so that after the call the slot reflects only this size read.
            modError._Exception = null;
            if (TimeOut > 0L)
            {
                vThread = new Thread(delegate ()
                {
                    _Size(File, ref FileSize);
                });
                vThread.Start();
                // TimeSpan counts 100 ns ticks, 10000 per millisecond, so a TimeOut of 1500
                // becomes 15,000,000 ticks, that is 1.5 s; the arithmetic stays in long.
                bJoined = vThread.Join(new TimeSpan(10000L * TimeOut));
                if (!bJoined)
                {
                    // A timed-out read returns 0, with no exception recorded.
                    FileSize = 0L;
                    vThread.Abort();
                }
                vThread = null;
            }
            else
                _Size(File, ref FileSize);
            return FileSize;
        }

        private static void _Size(string File, ref long FileSize)
        {
            try
            {
                // FileInfo.Length throws for a missing file, and the exception is stored below.
                FileSize = new FileInfo(File).Length;
            }
            catch (Exception ex)
            {
                // FileSize keeps its incoming value, which the caller initialises to 0.
                modError._Exception = ex;
            }
        }


        /// <summary>
        /// Ejecuta </summary>
        /// <returns>False si hubo excepción o si la aplicación terminó con otro código que no fuese 0</returns>
        public static bool _RunAndWait(string Filename, string Arguments, ProcessWindowStyle iWindowStyle = ProcessWindowStyle.Normal)
        {
            Process iProcess = null;
            int ExitCode;
            bool ReturnValue = false;
            try
            {
                iProcess = new Process();
                iProcess.StartInfo.FileName = Filename;
                iProcess.StartInfo.Arguments = Arguments;
                iProcess.StartInfo.WindowStyle = iWindowStyle;
                iProcess.Start();
                // WaitForExit has no limit here, so a program that never exits blocks the caller
                // indefinitely.
                iProcess.WaitForExit();
                // ExitCode is read before Close, since Close releases the process resources it is
                // read from.
                ExitCode = iProcess.ExitCode;
                iProcess.Close();
                ReturnValue = ExitCode == 0;
            }
            catch (Exception)
            {
            }
            // Dispose runs in its own try so it also runs after a failed start.
            try
            {
                if (iProcess != null)
                    iProcess.Dispose();
            }
            catch (Exception)
            {
            }
            return ReturnValue;
        }

        /// <summary>
        /// Starts the program without waiting for it; true means only that Start succeeded, not
        /// that the program ran correctly.
        /// </summary>
        public static bool _Run(string Filename, string Arguments, ProcessWindowStyle iWindowStyle = ProcessWindowStyle.Normal)
        {
            Process iProcess = null;
            bool ReturnValue = false;
            try
            {
                iProcess = new Process();
                iProcess.StartInfo.FileName = Filename;
                iProcess.StartInfo.Arguments = Arguments;
                iProcess.StartInfo.WindowStyle = iWindowStyle;
                iProcess.Start();
                // Close releases this Process object's handle; the started program keeps running.
                iProcess.Close();
                ReturnValue = true;
            }
            catch (Exception)
            {
            }
            try
            {
                if (iProcess != null)
                    iProcess.Dispose();
            }
            catch (Exception)
            {
            }
            return ReturnValue;
        }


        /// <summary>
        /// Extension de un archivo. Incluye el punto. Acepta punto suspensivos.
        /// </summary>
        public static string _GetExtension(string File)
        {
            // Returns the extension including the dot, or an empty string for null, empty or
            // extensionless input.
            int MyIndex;
            string ReturnValue = string.Empty;
            if (!string.IsNullOrEmpty(File))
            {
                try
                {
                    // Paths that contain either kind of slash are scanned by hand so that both
                    // separators count; a dot counts only if it follows the last separator.
                    if (File.IndexOf(@"\") >= 0 | File.IndexOf(@"/") >= 0)
                    {
                        MyIndex = File.LastIndexOf(".");
                        // Example: "C:\dir.v2\readme" has its last dot at 6 and last separator at
                        // 9, so no extension; "C:\dir\f.txt" gives ".txt". A name ending in a dot
                        // gives ".".
                        if (MyIndex > Math.Max(File.LastIndexOf(@"\"), File.LastIndexOf(@"/")))
                            ReturnValue = File.Substring(MyIndex);
                    }
                    else
                        ReturnValue = Path.GetExtension(File);
                }
                catch (Exception)
                {
                } // ojo no modificar las barras, verificado funciona bien
            }
            return ReturnValue;
        }

        /// <summary>
        /// Carpeta donde se encuentra un archivo sin incluir el último backslash. Incluye la unidad y servidor si las hay.
        /// </summary>
        public static string _GetFolder(string File)
        {
            // Returns the folder part of a path passed through modFolder._BackslashAdd, or an
            // empty string for null, empty input or a failure.
            int MyIndex;
            string ReturnValue = string.Empty;
            if (!string.IsNullOrEmpty(File))
            {
                try
                {
                    if (File.IndexOf(@"\") >= 0 | File.IndexOf(@"/") >= 0)  // toma en cuenta archivos UNC 
                    {
                        // Unlike _GetExtension, this cuts at the last occurrence of the separator
                        // returned by modFolder.GetPlatformPathsBackslash only, not at either
                        // slash.
                        MyIndex = File.LastIndexOf(WelsaLio._Folder.modFolder.GetPlatformPathsBackslash());
                        // The index must be above 0: a path whose only separator is the first
                        // character, or that lacks this separator, yields an empty string.
                        if (MyIndex > 0)
                            ReturnValue = WelsaLio._Folder.modFolder._BackslashAdd(File.Substring(0, MyIndex));
                    }
                    else
                        ReturnValue = WelsaLio._Folder.modFolder._BackslashAdd(Path.GetDirectoryName(File));
                }

                catch (Exception)
                {
                } // ojo no modificar las barras, verificado funciona bien
            }

            return ReturnValue;
        }

        /// <summary>
        /// Nombre del archivo sin la carpeta donde se ubica.
        /// </summary>
        /// <param name="bWithExtension">True si se incluye la extensión</param>
        public static string _GetFileName(string File, bool bWithExtension = true)
        {
            // Returns the name after the last platform separator, optionally without its
            // extension; empty on null, empty input or a failure.
            int MyIndex;

            string ReturnValue = string.Empty;

            if (!string.IsNullOrEmpty(File))
            {
                try
                {
                    if (File.IndexOf(@"\") >= 0 | File.IndexOf(@"/") >= 0)  // toma en cuenta archivos UNC 
                    {
                        MyIndex = File.LastIndexOf(WelsaLio._Folder.modFolder.GetPlatformPathsBackslash());
                        // Here the index may be 0, so "\a.txt" becomes "a.txt"; a path without
                        // that separator keeps the whole string.
                        if (MyIndex >= 0)
                            File = File.Substring(MyIndex + 1);
                        if (bWithExtension)
                            ReturnValue = File;
                        else
                        {
                            // The extension is cut at the last dot: "C:\d\a.tar.gz" gives "a.tar".
                            // When the last dot is the first character, as in ".profile", the
                            // result is an empty string.
                            MyIndex = File.LastIndexOf(@".");
                            if (MyIndex > 0)
                                File = File.Substring(0, MyIndex);
                            else if (MyIndex == 0)
                                File = string.Empty;
                            ReturnValue = File;
                        }
                    }
                    else if (bWithExtension)
                        ReturnValue = Path.GetFileName(File);
                    else
                        ReturnValue = Path.GetFileNameWithoutExtension(File);
                }
                catch (Exception)
                {
                } // ojo no modificar las barras, verificado funciona bien
            }
            return ReturnValue;
        }

        /// <summary>
        /// Incluye la carpeta y nombre del archivo pero no extensión.
        /// </summary>
        public static string _GetFolderFileName(string File)
        {
            // The folder as _GetFolder returns it, followed by the name without extension; either
            // part can be empty on its own.
            return _GetFolder(File) + _GetFileName(File, false);
        }


        /// <summary>
        /// Mueve un archivo de un lugar a otro. Borra el anterior. Similar a Rename, pero puede moverse entre dos carpetas diferentes. El destino es sobreescrito.
        /// </summary>
        /// <param name="Source">Archivo a mover.</param>
        /// <param name="Target">Nuevo nombre del archivo.</param>
        public static bool _Move(string Source, string Target)
        {
            // Uses the default 1500 ms timeout for the delete and the existence check.
            return _Move(Source, Target, 1500L);
        }

        /// <summary>
        /// Returns true when File.Move succeeded; false when the source is missing or the move
        /// threw, with the exception stored in modError._Exception.
        /// </summary>
        public static bool _Move(string Source, string Target, long TimeOut)
        {
            bool ReturnValue = false;
            // The target, unless it names the source, is deleted before the source is checked. A
            // missing source therefore still removes an existing target and returns false.
            if (string.Compare(Source, Target, true) != 0)
                _Delete(Target, TimeOut);
            if (_Exist(Source, TimeOut))
            {
                modError._Exception = null;
                try
                {
                    // The two-argument File.Move does not replace an existing target, so the
                    // delete above is what lets a move overwrite; if that delete failed, this
                    // throws and the method returns false.
                    System.IO.File.Move(Source, Target);
                    ReturnValue = true;
                }
                catch (Exception ex)
                {
                    modError._Exception = ex;
                    ReturnValue = false;
                }
            }
            return ReturnValue;
        }

        public static bool _MoveWithProgressBar(string Source,
           string Target, UIOption showUI, UICancelOption onUserCancel)
        {
            // Uses the default 1500 ms timeout for the delete and the existence check.
            return _MoveWithProgressBar(Source, Target, 1500L, showUI, onUserCancel);
        }

        public static bool _MoveWithProgressBar(string Source,
           string Target, long TimeOut, UIOption showUI, UICancelOption onUserCancel)
        {
            bool ReturnValue = false;
            // This follows the same order as _Move: delete the target unless it names the source,
            // check the source, then move with File.Move. showUI and onUserCancel are not read here.
            if (string.Compare(Source, Target, true) != 0)
                _Delete(Target, TimeOut);
            if (_Exist(Source, TimeOut))
            {
                modError._Exception = null;
                try
                {
                    System.IO.File.Move(Source, Target);
                    ReturnValue = true;
                }
                catch (Exception ex)
                {
                    modError._Exception = ex;
                    ReturnValue = false;
                }
            }
            return ReturnValue;
        }


        /// <summary>
        /// Lista los archivos de una carpeta filtrados con wildcards.
        /// </summary>
        /// <param name="File">Los únicos Wildcard que pueden usarse son *.*</param>
        public static void _List(string File, ref string[] vArray)
        {
            // With a TimeOut of 0 the listing runs on the calling thread with no time limit.
            _List(File, ref vArray, 0L);
        }

        public static void _List(string File, ref string[] vArray, long TimeOut)
        {
            // Top folder only; pass true to the private overload to include subfolders.
            _List(File, ref vArray, TimeOut, false);
        }

        /// <summary>
        /// Lista los archivos de una carpeta filtrados con wildcards. En caso de throw exception probablemente el directorio contiene atajos.
        /// </summary>
        /// <param name="File">Los únicos Wildcard que pueden usarse son *.*</param>
        public static void _ListWithSubFolder(string File, ref string[] vArray)
        {
            // Recursive listing with no time limit, run on the calling thread.
            _ListWithSubFolder(File, ref vArray, 0L);
        }

        /// <summary>
        /// Lista los archivos de una carpeta filtrados con wildcards. En caso de throw exception probablemente el directorio contiene atajos.
        /// </summary>
        /// <param name="File">Los únicos Wildcard que pueden usarse son *.*</param>
        public static void _ListWithSubFolder(string File, ref string[] vArray, long TimeOut)
        {
            // Same as _List but searches every subfolder below the folder part of File.
            _List(File, ref vArray, TimeOut, true);
        }

        /// <summary>
        /// Splits the pattern path into folder and name, so "C:\logs\*.txt" searches the folder
        /// from _GetFolder for "*.txt". Directory.GetFiles returns the whole set or throws, and the
        /// list is extended only after it returns, so a failure such as a missing folder or denied
        /// access adds nothing and records nothing.
        /// </summary>
        private static void _List(string File, bool bWithSubFolder, ref List<string> vList)
        {
            string[] vArray2 = Array.Empty<string>();

            try
            {
                if (bWithSubFolder)
                    vArray2 = Directory.GetFiles(modFile._GetFolder(File), modFile._GetFileName(File), System.IO.SearchOption.AllDirectories);
                else
                    vArray2 = Directory.GetFiles(modFile._GetFolder(File), modFile._GetFileName(File), System.IO.SearchOption.TopDirectoryOnly);
                vList.AddRange(vArray2);
            }
            catch (Exception)
            {
            }
            vArray2 = null;
        }

        /// <summary>
        /// Fills vArray with the matching full paths; it is set to an empty array first, so blank
        /// input, a timeout, an error or no matches all give an empty, non-null array.
        /// </summary>
        private static void _List(string File, ref string[] vArray, long TimeOut, bool bWithSubFolder)
        {
            List<string> vList = new List<string>();
            long MyTimer = 0L;
            Thread vThread;
            bool bJoined;
            vArray = null;
            vArray = null;
            vArray = Array.Empty<string>();
            modError._Exception = null;
            if (!string.IsNullOrEmpty(File))
            {
                if (TimeOut > 0L)
                {
                    // The worker appends into the captured vList, which this thread then reads.
                    vThread = new Thread(delegate ()
                    {
                        _List(File, bWithSubFolder, ref vList);
                    });
                    vThread.Start();
                    bJoined = vThread.Join((int)TimeOut);
                    if (!bJoined)
                    {
                        // On timeout anything the worker may have added is discarded, so the
                        // caller sees no partial result.
                        vList.Clear();
                        vThread.Abort();
                    }
                    vThread = null;
                }
                else
                    _List(File, bWithSubFolder, ref vList);
                // When the list is empty, vArray keeps the empty array set above.
                if (vList.Count > 0)
                    vArray = vList.ToArray();
            }
            vList.Clear();
            vList = null;
        }


        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref string DateTime)
        {
            // Last write time in UTC with a 1500 ms timeout.
            _DateTime_Size(File, ref Size, ref DateTime, EnumFileDateTime.LastWriteTimeUTC, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref string DateTime, long TimeOut)
        {
            // Last write time in UTC with the given timeout.
            _DateTime_Size(File, ref Size, ref DateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref string DateTime, EnumFileDateTime Type)
        {
            // Given timestamp kind with a 1500 ms timeout.
            _DateTime_Size(File, ref Size, ref DateTime, Type, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref string DateTime, EnumFileDateTime Type, long TimeOut)
        {
            DateTime vDateTime = default;
            if (_Exist(File, TimeOut))
            {
                Size = _SizeWithoutCheck(File, TimeOut);
                DateTime = _DateTime(File, Type, ref vDateTime, TimeOut);
            }
            else
            {
                Size = 0L;
                DateTime = string.Empty;
            }
            vDateTime = default;
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref DateTime dDateTime)
        {
            // Last write time in UTC with a 1500 ms timeout.
            _DateTime_Size(File, ref Size, ref dDateTime, EnumFileDateTime.LastWriteTimeUTC, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref DateTime dDateTime, long TimeOut)
        {
            // Last write time in UTC with the given timeout.
            _DateTime_Size(File, ref Size, ref dDateTime, EnumFileDateTime.LastWriteTimeUTC, TimeOut);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref DateTime dDateTime, EnumFileDateTime Type)
        {
            // Given timestamp kind with a 1500 ms timeout.
            _DateTime_Size(File, ref Size, ref dDateTime, Type, 1500L);
        }

        [Obsolete("Abort thread is not supported on .NetCore")]
        public static void _DateTime_Size(string File, ref long Size, ref DateTime dDateTime, EnumFileDateTime Type, long TimeOut)
        {
            if (_Exist(File))
            {
                Size = _SizeWithoutCheck(File, TimeOut);
                // The formatted string is discarded; the DateTime comes back through dDateTime,
                // which keeps its incoming value if the read throws and becomes default on a
                // timeout.
                _ = _DateTime(File, Type, ref dDateTime, TimeOut);
            }
            else
            {
                Size = 0L;
                dDateTime = default(DateTime);
            }
        }


        /// <summary>
        /// Fecha y Hora del last write del archivo. Si enviás una carpeta trae la fecha de la carpeta.
        /// </summary>
        [Obsolete("Abort thread is not supported on .NetCore")]
        public static string _DateTime(string File)
        {
            // Last write time in UTC with a 1500 ms timeout.
            return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, 1500L);
        }

        /// <summary>
        /// Fecha y Hora del last write del archivo. Si enviás una carpeta trae la fecha de la carpeta.
        /// </summary>
        [Obsolete("Abort thread is not supported on .NetCore")]
        public static string _DateTime(string File, long TimeOut)
        {
            // Last write time in UTC with the given timeout.
            return _DateTime(File, EnumFileDateTime.LastWriteTimeUTC, TimeOut);
        }

        /// <summary>
        /// Fecha y Hora del File. Si enviás una carpeta trae la fecha de la carpeta.
        /// </summary>
        [Obsolete("Abort thread is not supported on .NetCore")]
        public static string _DateTime(string File, EnumFileDateTime Type)
        {
            // Given timestamp kind with a 1500 ms timeout.
            return _DateTime(File, Type, 1500L);
        }

        /// <summary>
        /// Fecha y Hora del File. Si enviás una carpeta trae la fecha de la carpeta.
        /// </summary>
        [Obsolete("Abort thread is not supported on .NetCore")]
        public static string _DateTime(string File, EnumFileDateTime Type, long TimeOut)
        {
            DateTime dDateTime = default;
            string ReturnValue = string.Empty;
            if (_Exist(File, TimeOut))
                ReturnValue = _DateTime(File, Type, ref dDateTime, TimeOut);
            return ReturnValue;
        }

        /// <summary>
        /// A ref parameter cannot be used inside an anonymous method, so the DateTime travels
        /// through a one-element list the worker can write to. The list is seeded with the incoming
        /// value, so a read that throws leaves dDateTime unchanged, while a timeout sets it to
        /// default.
        /// </summary>
        private static string _DateTime(string File, EnumFileDateTime Type, ref DateTime dDateTime, long TimeOut)
        {
            Thread vThread;
            List<DateTime> lDateTime = new List<DateTime>();
            string ReturnValue = string.Empty;
            lDateTime.Add(dDateTime);
            bool bJoined;
            if (TimeOut > 0L)
            {
                vThread = new Thread(delegate ()
                {
                    _DateTime(File, Type, ref lDateTime, ref ReturnValue);
                });
                vThread.Start();
                // Join returns false when the worker has not finished within TimeOut milliseconds.
                bJoined = vThread.Join((int)TimeOut);
                if (!bJoined)
                {
                    ReturnValue = string.Empty;
                    lDateTime[0] = default(DateTime);
                    vThread.Abort();
                }
                vThread = null;
            }
            else
                _DateTime(File, Type, ref lDateTime, ref ReturnValue);
            // Copies the worker's result, or the seed or default value, back to the caller's
            // variable.
            dDateTime = lDateTime[0];
            return ReturnValue;
        }

        /// <summary>
        /// Reads one timestamp of the kind chosen by Type; the plain kinds return local time and
        /// the UTC kinds return UTC, and the string carries no zone marker.
        /// </summary>
        private static void _DateTime(string File, EnumFileDateTime Type, ref List<DateTime> lDateTime, ref string sDateTime)
        {
            StringBuilder StringBuilder = new StringBuilder();
            DateTime dDateTime = default;
            try
            {
                // A Type outside the six named values leaves dDateTime at default(DateTime), which
                // is then formatted like a real timestamp.
                switch (Type)
                {
                    case EnumFileDateTime.CreationTime:
                        {
                            dDateTime = System.IO.File.GetCreationTime(File);
                            break;
                        }

                    case EnumFileDateTime.LastWriteTime:
                        {
                            dDateTime = System.IO.File.GetLastWriteTime(File);
                            break;
                        }

                    case EnumFileDateTime.LastAccessTime:
                        {
                            dDateTime = System.IO.File.GetLastAccessTime(File);
                            break;
                        }

                    case EnumFileDateTime.CreationTimeUTC:
                        {
                            dDateTime = System.IO.File.GetCreationTimeUtc(File);
                            break;
                        }

                    case EnumFileDateTime.LastWriteTimeUTC:
                        {
                            dDateTime = System.IO.File.GetLastWriteTimeUtc(File);
                            break;
                        }

                    case EnumFileDateTime.LastAccessTimeUTC:
                        {
                            dDateTime = System.IO.File.GetLastAccessTimeUtc(File);
                            break;
                        }
                }
                lDateTime[0] = dDateTime;
                // The text is 8 digits of date, a space, then 13 digits of hours, minutes, seconds
                // and seven fractional digits, so strings of the same kind sort in time order.
                StringBuilder.AppendFormat("{0} {1}", dDateTime.ToString(@"yyyyMMdd"), dDateTime.ToString("HHmmssfffffff"));
            }
            catch (Exception)
            {
            }
            // If any read threw, the builder is still empty and the caller gets an empty string.
            sDateTime = StringBuilder.ToString();
            StringBuilder.Clear();
            StringBuilder = null;
            dDateTime = default(DateTime);
        }


        public static bool _Delete(string File)
        {
            // Uses the default 1500 ms timeout for the existence check.
            return _Delete(File, 1500L);
        }

        /// <summary>No manejar el error, porque es normal</summary>
        public static bool _Delete(string File, long TimeOut)
        {
            bool ReturnValue = true;
            if (_Exist(File, TimeOut))
            {
                modError._Exception = null;
                try
                {
                    System.IO.File.Delete(File);
                }
                catch (Exception ex)
                {
                    ReturnValue = false;
                    modError._Exception = ex;
                }
            }
            return ReturnValue;
        }


        /// <summary>
        /// Transformación de los parámetros en representación de fechas, utilizadas principalmente en MACROS y en Backups.
        /// Los parámetros son de la forma. YYYY, YYY, Y, MMMM, MMM, MM, M, DDDD, DDD, DD, D, HH, H, SS, S y dDDDD.
        /// También podés modificar los valores con sufijo como YYYY+1, YYYY-2, MMMM+1, dDDD-2 y dDD+3.
        /// </summary>
        public static string _CustomizeParametrics(string sFile)
        {
            // Expands placeholders using the current local date and time.
            return _CustomizeParametrics(sFile, DateTime.Now);
        }

        /// <summary>
        /// Transformación de los parámetros por una representación de fechas, utilizadas principalmente en MACROS y en Backups.
        /// Los parámetros son de la forma. YYYY, YYY, Y, MMMM, MMM, MM, M, DDDD, DDD, DD, D, HH, H, SS, S y dDDDD.
        /// También podés modificar los valores con sufijo como YYYY+1, YYYY-2, MMMM+1, dDDD-2 y dDD+3.
        /// </summary>
        /// <param name="dDateTime">El default representa la fecha actual.</param>
        public static string _CustomizeParametrics(string sFile, DateTime dDateTime)
        {
            string ReturnValue = sFile;
            int Count, ValueStart, MyModui, IndexOf, IndexCloser, FiltroModuleValue, MyMax;
            string sChar;
            string[] vArray, vPosition;
            int[] vOrder;

            sChar = string.Empty;
            // Each entry's index is stored in vOrder and later picks how that placeholder is
            // formatted; lower-case entries follow .NET custom format letters, upper-case D
            // entries are handled separately.
            vArray = new string[] { "yyyy", "yyy", "yy", "MMMM", "MMM", "MM", "M", "dddd", "ddd", "dd", "d", "HH", "H", "mm", "m", "ss", "s", "DDDD", "dDD", "DD", "DDD" };
            vPosition = new string[vArray.Length];
            vOrder = new int[vArray.Length];
            // Index of the last filled slot in vPosition and vOrder; -1 means no placeholder was
            // found.
            MyMax = -1;
            try
            {
                // Primero se localizan los (+-)
                for (MyModui = 0; MyModui <= 2; MyModui++)
                {
                    for (Count = 0; Count <= vArray.Length - 1; Count++)
                    {
                        switch (MyModui)
                        {
                            case 0:
                                {
                                    sChar = @"{" + vArray[Count] + @"+";
                                    break;
                                }

                            case 1:
                                {
                                    sChar = @"{" + vArray[Count] + @"-";
                                    break;
                                }

                            case 2:
                                {
                                    sChar = @"{" + vArray[Count] + @"}";
                                    break;
                                }
                        }

                        FiltroModuleValue = 0;
                        // IndexOf finds only the first occurrence per token and pass. Replace
                        // later changes every identical copy, but "{yyyy+1}{yyyy+2}" records only
                        // "{yyyy+1}" and leaves "{yyyy+2}" as literal text.
                        IndexOf = ReturnValue.IndexOf(sChar);
                        if (IndexOf >= 0)
                        {
                            if (MyModui <= 1)
                            {
                                // The closing brace is searched from the placeholder start, and
                                // the value runs from just after the token up to it, sign
                                // included.
                                IndexCloser = ReturnValue.IndexOf(@"}", IndexOf);
                                ValueStart = IndexOf + 1 + vArray[Count].Length;
                                // Example: "{MM-3}" gives the text "-3" and an offset of -3.
                                // Non-numeric text such as "{MM+x}" throws, which ends phase one;
                                // placeholders already collected are still replaced.
                                FiltroModuleValue = Convert.ToInt32(ReturnValue.Substring(ValueStart, IndexCloser - ValueStart));
                                // The full placeholder text, for example "{MM-3}", becomes the
                                // string that phase two replaces.
                                sChar = ReturnValue.Substring(IndexOf, IndexCloser - IndexOf + 1);
                            }
                            MyMax += 1;
                            vPosition[MyMax] = sChar;
                            vOrder[MyMax] = Count;
                            // An offset of 0, as in "{dd+0}", leaves the date untouched.
                            if (FiltroModuleValue != 0)
                            {
                                // Offsets accumulate on the same value: "{yyyy+1}{MM+2}" adds a
                                // year and then two months. Tokens without a case here, such as
                                // "yyy" and the upper-case D tokens, have their offset parsed but
                                // the date does not move.
                                switch (vArray[Count])
                                {
                                    case "yyyy":
                                    case "yy":
                                        {
                                            dDateTime = dDateTime.AddYears(FiltroModuleValue);
                                            break;
                                        }

                                    case "MMMM":
                                    case "MMM":
                                    case "MM":
                                    case "M":
                                        {
                                            dDateTime = dDateTime.AddMonths(FiltroModuleValue);
                                            break;
                                        }

                                    case "dddd":
                                    case "ddd":
                                    case "dd":
                                    case "d":
                                        {
                                            // Day offsets can roll the month and year, so "{dd+1}"
                                            // on the last day of a month also changes what "{MM}"
                                            // shows.
                                            dDateTime = dDateTime.AddDays(FiltroModuleValue);
                                            break;
                                        }

                                    case "HH":
                                    case "H":
                                        {
                                            dDateTime = dDateTime.AddHours(FiltroModuleValue);
                                            break;
                                        }

                                    case "mm":
                                    case "m":
                                        {
                                            dDateTime = dDateTime.AddMinutes(FiltroModuleValue);
                                            break;
                                        }

                                    case "ss":
                                    case "s":
                                        {
                                            dDateTime = dDateTime.AddSeconds(FiltroModuleValue);
                                            break;
                                        }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            // ahora a literar
            try
            {
                // Replaces the collected placeholders in the order they were found, using the date
                // shifted in phase one.
                for (Count = 0; Count <= MyMax; Count++)
                {
                    switch (vArray[vOrder[Count]])
                    {
                        // Single-letter tokens are padded to two digits, because a one-letter
                        // string passed to DateTime.ToString is read as a standard format; month 3
                        // becomes "03".
                        case "M":
                            {
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.Month.ToString(@"00"));
                                break;
                            }

                        case "d":
                            {
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.Day.ToString(@"00"));
                                break;
                            }

                        case "H":
                            {
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.Hour.ToString(@"00"));
                                break;
                            }

                        case "m":
                            {
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.Minute.ToString(@"00"));
                                break;
                            }

                        case "s":
                            {
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.Second.ToString(@"00"));
                                break;
                            }

                        case "DDD":
                        case "DDDD":
                            {
                                // The day of the week is written as one digit, Sunday 0 to
                                // Saturday 6.
                                ReturnValue = ReturnValue.Replace(vPosition[Count], ((int)dDateTime.DayOfWeek).ToString(@"0"));
                                break;
                            }

                        default:
                            {
                                // Other tokens are used as custom format strings: "yyyy" gives the
                                // four-digit year, "MMMM" the month name and "dddd" the day name
                                // in the current culture.
                                ReturnValue = ReturnValue.Replace(vPosition[Count], dDateTime.ToString(vArray[vOrder[Count]]));
                                break;
                            }
                    }
                }
            }
            catch (Exception)
            {
            }
            vArray = null;
            vPosition = null;
            vOrder = null;
            return ReturnValue;
        }

        /// <summary>
        /// Retorna Exception.
        /// </summary>
        public static bool _ReadBytes(string File, ref byte[] vBytes)
        {
            // Uses the default 1500 ms timeout for the existence check.
            return _ReadBytes(File, ref vBytes, 1500L);
        }

        /// <summary>
        /// Retorna Exception.
        /// </summary>
        public static bool _ReadBytes(string File, ref byte[] vBytes, long TimeOut)
        {
            bool ReturnValue = false;
            long Length;
            FileStream FileReader = null;
            BinaryReader BinaryReader = null;
            modError._Exception = null;
            if (_Exist(File, TimeOut))
            {
                try
                {
                    // FileShare.ReadWrite lets the file be opened while another process is reading
                    // or writing it.
                    FileReader = System.IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    try
                    {
                        BinaryReader = new BinaryReader(FileReader);
                    }
                    catch (Exception ex)
                    {
                        modError._Exception = ex;
                    }
                    if (BinaryReader != null)
                    {
                        try
                        {
                            // Cleared before reading, so a failure after this point leaves vBytes
                            // null.
                            vBytes = null;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            // The length comes from a separate FileInfo query run on this thread
                            // and is cast to int. If the file shrank meanwhile, ReadBytes returns
                            // fewer bytes; if it grew, the extra bytes are not read.
                            Length = _SizeWithoutCheck(File, 0L);
                            if (Length > 0L)
                                vBytes = BinaryReader.ReadBytes((int)Length);
                            else
                                vBytes = Array.Empty<byte>();
                            ReturnValue = true;
                        }
                        catch (Exception ex)
                        {
                            modError._Exception = ex;
                        }
                        BinaryReader.Close();
                    }
                    FileReader.Close();
                }
                catch (Exception ex)
                {
                    modError._Exception = ex;
                }
            }
            return ReturnValue;
        }

        public static bool _ReadText(string File, ref string value)
        {
            // A null encoding falls back to Encoding.Default in the main overload; the existence
            // check uses 1500 ms.
            Encoding Encoding = default;
            return _ReadText(File, ref value, Encoding, 1500L);
        }

        public static bool _ReadText(string File, ref string value, long TimeOut)
        {
            // A null encoding falls back to Encoding.Default in the main overload.
            Encoding Encoding_Renamed = default;
            return _ReadText(File, ref value, Encoding_Renamed, TimeOut);
        }

        public static bool _ReadText(string File, ref string value, Encoding oEncoding)
        {
            // Uses the default 1500 ms timeout for the existence check.
            return _ReadText(File, ref value, oEncoding, 1500L);
        }

        /// <summary>
        /// Retorna Exception.
        /// </summary>
        public static bool _ReadText(string File, ref string value, Encoding oEncoding, long TimeOut)
        {
            bool ReturnValue = false;
            FileStream FileReader = null;
            StreamReader BinaryReader = null;
            bool bEncoding = false;
            modError._Exception = null;
            if (_Exist(File, TimeOut))
            {
                value = string.Empty;
                try
                {
                    if (oEncoding == null)
                    {
                        // Encoding.Default is the system ANSI code page on .NET Framework and
                        // UTF-8 on .NET Core and later.
                        oEncoding = Encoding.Default;
                        bEncoding = true;
                    }
                    try
                    {
                        // Shared read access, as in _ReadBytes, so files held open by other
                        // writers can still be read.
                        FileReader = System.IO.File.Open(File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                        try
                        {
                            BinaryReader = new StreamReader(FileReader, oEncoding);
                        }
                        catch (Exception ex)
                        {
                            modError._Exception = ex;
                        }
                        if (BinaryReader is object)
                        {
                            try
                            {
                                value = BinaryReader.ReadToEnd();
                                ReturnValue = true;
                            }
                            catch (Exception ex)
                            {
                                modError._Exception = ex;
                            }
                            BinaryReader.Close();
                        }
                        FileReader.Close();
                    }
                    catch (Exception ex)
                    {
                        modError._Exception = ex;
                    }
                }
                catch (Exception ex)
                {
                    modError._Exception = ex;
                }
                if (bEncoding)
                    oEncoding = null;
            }
            return ReturnValue;
        }


        /// <summary>
        /// Copia un archivo. Sobreescribe el destino.
        /// </summary>
        /// <param name="Source">Archivo a Copiar.</param>
        /// <param name="Target">Nuevo nombre del archivo.</param>
        public static bool _Copy(string Source, string Target, UIOption showUI = UIOption.OnlyErrorDialogs, UICancelOption onUserCancel = UICancelOption.ThrowException)
        {
            bool ReturnValue = true;
            if (string.Compare(Source, Target, true) != 0)
            {
                ReturnValue = false;
                _Delete(Target, 1500L);
                if (_Exist(Source, 1500L))
                {
                    modError._Exception = null;
                    try
                    {
                        System.IO.File.Copy(Source, Target);
                        ReturnValue = true;
                    }
                    catch (Exception ex)
                    {
                        modError._Exception = ex;
                        ReturnValue = false;
                    }
                }
            }
            return ReturnValue;
        }

        public static bool _WriteBytes(string File, byte[] vBytes, bool bDeleteFile = true, int lengthArray = -1)
        {
            bool ReturnValue = false;
            FileStream writerFile = null;
            try
            {
                modError._Exception = null;
                try
                {
                    FileMode MyBit;
                    // FileMode.Create replaces any existing contents; FileMode.Append writes after
                    // them and creates the file if it does not exist.
                    if (bDeleteFile)
                        MyBit = FileMode.Create;
                    else
                        MyBit = FileMode.Append;
                    // FileShare.ReadWrite lets other handles read and write the file while it is
                    // open here.
                    writerFile = System.IO.File.Open(File, MyBit, FileAccess.Write, FileShare.ReadWrite);  // ReadWrite
                    try
                    {
                        int MyLength;
                        // A negative lengthArray writes the whole array; otherwise the smaller
                        // count wins: a 10-byte array with lengthArray 4 writes 4 bytes, and with
                        // 20 writes 10.
                        if (lengthArray < 0)
                            MyLength = vBytes.Length;
                        else
                            MyLength = Math.Min(vBytes.Length, lengthArray);
                        writerFile.Write(vBytes, 0, MyLength);
                        ReturnValue = true;
                    }
                    catch (Exception ex)
                    {
                        modError._Exception = ex;
                    }
                    // Closed even when Write threw, since that error is caught inside.
                    writerFile.Close();
                }
                catch (Exception ex)
                {
                    modError._Exception = ex;
                }
            }
            catch (Exception ex)
            {
                modError._Exception = ex;
            }
            return ReturnValue;
        }

        public static char[] _GetInvalidChars(bool bAll)
        {
            int Index;
            List<char> vList = new List<char>();
            vList.AddRange(Path.GetInvalidFileNameChars());
            if (!bAll)
            {
                // Walks backwards so each RemoveAt shifts only entries already checked.
                for (Index = vList.Count - 1; Index >= 0; Index += -1)
                {
                    if (vList[Index] <= 31)
                        vList.RemoveAt(Index);
                }
            }
            return vList.ToArray();
        }


        public enum EnumFileDateTime
        {
            CreationTime = 0,
            LastWriteTime = 1,
            LastAccessTime = 2,
            CreationTimeUTC = 3,
            LastWriteTimeUTC = 4,
            LastAccessTimeUTC = 5
        }
    }
}
