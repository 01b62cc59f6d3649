/*
 * Gathers facts about the running program and holds a few small concurrency and buffer helpers.
 * Application finds the entry assembly's entry type, version info, path, product name and version
 * once, and keeps each in a static field, most of them behind one shared lock. Arrays removes one
 * element by building a shorter array. AtomicStruct and BarrierSynchronizationObject coordinate
 * threads around a value or a shutdown. BinaryMessage exposes and releases a binary buffer, and
 * BoxedCache holds ready-made boolean boxes.
 */
namespace WelsaLio
{
    using System;
    using System.Diagnostics;
    using System.Linq;
    using System.Reflection;
    using System.Threading;

    using Debug= System.Diagnostics.Debug;

    /// <summary>
    /// Fornisce informazioni sulla applicazione corrente.
    /// </summary>
    public static class Application
    {
        /// <summary>
        /// Each cache field stays null until it is first filled; a field left null is computed
        /// again on the next access.
        /// </summary>
        private static string? executablePath;
        private static string? productVersion;
        private static string? productName;
        private static FileVersionInfo? versionInfo;
        private static Type? entryType;

        /// <summary>
        /// Shared by GetEntryType, GetVersionInfo, ProductName and ProductVersion; C# lock is
        /// reentrant, so GetVersionInfo and ProductName can call GetEntryType while already holding
        /// it.
        /// </summary>
        private static readonly object syncRoot = new();

        private static Type? GetEntryType()
        {
            lock(syncRoot)
            {
                if(entryType == null)
                {
                    var ass = Assembly.GetEntryAssembly();
                    if(ass is not null)
                    {
                        // ReflectedType is the type the entry method was obtained through; if the
                        // assembly has no EntryPoint, the cache stays null.
                        entryType = ass.EntryPoint?.ReflectedType;
                    }
                }
            }

            return entryType;
        }

        private static FileVersionInfo? GetVersionInfo()
        {
            lock(syncRoot)
            {
                if(versionInfo is null)
                {
                    // Prefers the module file of the entry type and uses ExecutablePath only when
                    // no entry type is found; if neither is available, nothing is cached.
                    if(GetEntryType() is { } type)
                    {
                        versionInfo = FileVersionInfo.GetVersionInfo(type.Module.FullyQualifiedName);
                    }
                    else if(Application.ExecutablePath is { } path)
                    {
                        versionInfo = FileVersionInfo.GetVersionInfo(path);
                    }
                }
            }

            return versionInfo;
        }

        /// <summary>
        /// Gets the path for the executable file that started the application, not including the executable name.
        /// </summary>
        public static string ExecutablePath
        {
            get
            {
                if(executablePath == null)
                {
                    var assembly = Assembly.GetEntryAssembly();

                    if(assembly != null)
                    {
                        var location = assembly.CodeBase;
                        var uri = new Uri(location);

                        if(uri.IsFile)
                        {
                            // Uri parsing moves a '#' and everything after it into Fragment, which
                            // keeps the leading '#'. Appending it unescaped restores a path like
                            // C:\a#b\App.dll, which LocalPath alone would cut short.
                            executablePath = uri.LocalPath + Uri.UnescapeDataString(uri.Fragment);
                        }
                        else
                        {
                            executablePath = uri.ToString();
                        }
                    }
                }

                return executablePath;
            }
        }

        /// <summary>
        /// Gets the name of the product.
        /// </summary>
        public static string? ProductName
        {
            get
            {
                lock(syncRoot)
                {
                    // The lookup order is the AssemblyProduct attribute, then the trimmed product
                    // name from the file version info, then a name derived from the entry type.
                    // Each step runs only when the previous one gave null or an empty string.
                    if(productName == null)
                    {
                        var assembly = Assembly.GetEntryAssembly();
                        if(assembly != null)
                        {
                            var info = assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false);
                            if(info != null && info.Any())
                            {
                                productName = ((AssemblyProductAttribute)info[0]).Product;
                            }
                        }

                        if(productName == null || productName.Length == 0)
                        {
                            productName = GetVersionInfo()?.ProductName;
                            if(productName != null)
                            {
                                // Trimming happens before the emptiness check below, so a
                                // whitespace-only file product name counts as missing.
                                productName = productName.Trim();
                            }
                        }

                        if(productName == null || productName.Length == 0)
                        {
                            if(GetEntryType() is {} productType)
                            {
                                var nameSpace = productType.Namespace;
                                if(!String.IsNullOrEmpty(nameSpace))
                                {
                                    // Takes the last namespace segment: for Foo.Bar.App, pos is 7
                                    // and the result is App. With no dot, or a trailing dot, the
                                    // whole namespace is used.
                                    var pos = nameSpace.LastIndexOf('.');
                                    if(pos != -1 && pos < nameSpace.Length-1)
                                    {
                                        productName = nameSpace.Substring(pos+1);
                                    }
                                    else
                                    {
                                        productName = nameSpace;
                                    }
                                }
                                else
                                {
                                    // A type in the global namespace has no Namespace, so its own
                                    // name is used instead.
                                    productName = productType.Name;
                                }
                            }
                        }
                    }
                }

                return productName;
            }
        } /* ProductName (Property) */

        /// <summary>
        /// Gets the version of the product.
        /// </summary>
        public static string ProductVersion
        {
            get
            {
                lock(syncRoot)
                {
                    // Same fallback chain as ProductName, but it ends with the fixed string
                    // 0.0.0.1. Once computed, the cached value is never null or empty, and later
                    // calls return it directly.
                    if(productVersion == null)
                    {
                        var assembly = Assembly.GetEntryAssembly();
                        if(assembly != null)
                        {
                            // The informational version is kept exactly as written; only the
                            // file-version fallback is trimmed.
                            var info = assembly.GetCustomAttributes(typeof(AssemblyInformationalVersionAttribute), false);
                            if(info != null && info.Any())
                            {
                                productVersion = ((AssemblyInformationalVersionAttribute)info[0]).InformationalVersion;
                            }
                        }

                        if(productVersion == null || productVersion.Length == 0)
                        {
                            //  try using rather ProductVersion
                            productVersion = GetVersionInfo()?.ProductVersion;
                            if(productVersion != null)
                            {
                                productVersion = productVersion.Trim();
                            }
                        }

                        if(productVersion == null || productVersion.Length == 0)
                        {
                            productVersion = "0.0.0.1";
                        }
                    }
                }
            
                return productVersion;
            }
        }

#pragma warning disable CA1416 // Il commento deve specificare i sistemi operativi validi per la piattaforma
        /// <summary>
        /// Starts cmd as an executable file with no arguments, no shell and no window, and returns
        /// everything it writes to standard output.
        /// </summary>
        [Obsolete("Modificare per supportare anche l' esecuzione di comandi linux")]
        public static string Shell(string cmd)
        {
            // UseShellExecute must be false for RedirectStandardOutput to be allowed.
            var process = new Process
            {
                StartInfo = new ProcessStartInfo
                {
                    FileName = cmd,
                    RedirectStandardOutput = true,
                    UseShellExecute = false,
                    CreateNoWindow = true
                }
            };

            process.Start();
            // Output is read to the end before WaitForExit; waiting first could block for good
            // once the child fills the redirected pipe.
            var result = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return result;
        }
#pragma warning restore CA1416 // Il commento deve specificare i sistemi operativi validi per la piattaforma
    } /* Application (Class) */


    public static class Arrays
    {
 
        /// <summary>
        /// Rimuove in maniera NON safe un determinato indice all' interno di un'array.
        /// </summary>
        public static void RemoveAt<T>(ref T[] source, int indexToRemove)
        {
            RemoveAt(ref source, indexToRemove, false);
        }

        /// <summary>
        /// Builds an array one element shorter and reassigns the caller's variable, so source must
        /// hold at least one element. Example: for length 5 and index 2, items 0-1 are copied, then
        /// items 3-4 go into slots 2-3. With copyOnlyItemsBefore, slots from indexToRemove onward
        /// stay default(T).
        /// </summary>
        public static void RemoveAt<T>(ref T[] source, int indexToRemove, bool copyOnlyItemsBefore)
        {
            var newArray = new T[source.Length - 1];

            if(indexToRemove > 0)
            {
                Array.Copy(source, newArray, indexToRemove);
            }

            // False when the last element is removed (index 4 of 5), since nothing follows it.
            if(indexToRemove < newArray.Length && !copyOnlyItemsBefore)
            {
                Array.Copy(source, indexToRemove+1, newArray, indexToRemove, source.Length - indexToRemove-1);
            }

            source = newArray;
        }
    }
    
    /// <summary>
    /// Struttura semplice per l' accesso concorrente ad un valore protetto da uno SpinLock.
    /// </summary>
    /// <remarks>Si potrebbe usare anche un ReaderWriterLock, ma visto i dati contenuti dovrebbero essere semplici, al massimo qualche centinaio di byte,<br/>
    /// quindi lo spin sarebbe effettivamente piú efficiente.</remarks>
    /// <typeparam name="T">Il tipo del valore contenuto, deve essere di una struttura.</typeparam>
    public struct AtomicStruct<T> where T: struct
    {
        /// <summary>
        /// Read and written only while spinLock is held, so a reader never sees a value that is
        /// half overwritten.
        /// </summary>
        private T value;
        private SpinLock spinLock;


        public void Update(in T value)
        {
            var lockTaken = false;
            spinLock.Enter(ref lockTaken);
            this.value = value;
            if(lockTaken)
            {
                spinLock.Exit();
            }
        }

        public T Value
        {
            get
            {
                // The copy is made inside the lock and returned after release, so later updates
                // cannot change what the caller got.
                T ret;

                var lockTaken = false;
                spinLock.Enter(ref lockTaken);
                ret = value;
                if(lockTaken)
                {
                    spinLock.Exit();
                }
                return ret;
            }
        } /* Value (Property) */
    } /* AtomicStruct<T> (Structure) */

    /// <summary>
    /// Struttura per gestire dinamicamente l' auto dispose di una struttura.
    /// </summary>
    public readonly ref struct AutoDisposableStruct<T> where T: struct, IDisposable
    {
        /// <summary>
        /// Holds a reference to the caller's variable, not a copy of it; the ref struct rules keep
        /// instances on the stack, as that reference requires.
        /// </summary>
        private readonly Microsoft.Toolkit.HighPerformance.Ref<T> data;

        public AutoDisposableStruct(ref T data)
        {
            this.data = new(ref data);
        }
    }

    /// <summary>
    /// Synch object per poter ricevere ed attendere la liberazione di thread.<br/>
    /// Thread-safe.
    /// </summary>
    public sealed class BarrierSynchronizationObject: IDisposable
    {
        private readonly Action disposeAction;
        /// <summary>
        /// 0 while live and 1 once Dispose has started; it is changed only through CompareExchange,
        /// so exactly one caller wins.
        /// </summary>
        private int disposed;
        /// <summary>
        /// Starts with no participants and is set to null at the end of Dispose, which makes later
        /// joins fail.
        /// </summary>
        private Barrier barrier = new(0);


        public BarrierSynchronizationObject(Action onDispose)
        {
            disposeAction = onDispose;
        }


        /// <summary>
        /// Reads the current barrier, adds the caller as a participant and waits at it. Returns
        /// false without joining once the field is null.
        /// </summary>
        private bool TryJoinBarrier(out Barrier? current)
        {
            current = Volatile.Read(ref barrier);
            
            if(current == null)
            {
                return false;
            }

            current.AddParticipant();
            current.SignalAndWait();
            return true;
        }

        private bool IsDisposed()
        {
            return Volatile.Read(ref disposed) > 0;
        }

        private bool TryMarkDisposed()
        {
            var old = Interlocked.CompareExchange(ref disposed, 1, 0);
            return !(old > 0);
        }

        /// <summary>
        /// On success, the returned scope owns one participant and must be disposed to remove it.
        /// The disposed check runs after joining, so a caller that joined during Dispose gives its
        /// participant back and fails.
        /// </summary>
        public bool TryEnterBarrier(out PartecipantScope scope)
        {
            scope = default;

            var joined = TryJoinBarrier(out var current);
            // disposed is set before the barrier field is cleared, so a failed join always ends
            // here and current is never used while null.
            if(IsDisposed())
            {
                if(joined) current!.RemoveParticipant();
                return false;
            }
            
            scope = new(current!);
            return true;
        }

        /// <summary>
        /// Sblocca e rilascia il controllo a tutti i thread che attendono nella barriera.
        /// </summary>
        public void Dispose()
        {
            // Only the first Dispose call continues; later calls return at once.
            if(!TryMarkDisposed())
            {
                return;
            }

            // prende il lock della barriera e notifica ad altri thread in arrivo di bloccarsi
            TryJoinBarrier(out var current);
            // The callback runs while Dispose still counts as a participant, before it leaves the
            // barrier and clears it.
            disposeAction();
            current!.RemoveParticipant();
            // Once the field is cleared, TryJoinBarrier returns false for every later caller.
            Interlocked.Exchange(ref barrier!, null);
        }
        
        /// <summary>
        /// Returned by TryEnterBarrier; disposing it removes the one participant added on entry.
        /// </summary>
        public readonly struct PartecipantScope: IDisposable
        {
            private readonly Barrier barrier;


            public PartecipantScope(Barrier barrier)
            {
                this.barrier = barrier;
            }

            public void Dispose()
            {
                barrier.RemoveParticipant();
            }
        }
    }

    public struct BinaryMessage: IDisposable
    {
        internal BinaryMessage(WelsaLio.Buffers.AdaptiveBuffer<byte, byte, Buffers.DummyDecoder> buffer)
        {
            this.buffer = buffer;
        }


        private Buffers.AdaptiveBuffer<byte, byte, Buffers.DummyDecoder> buffer;


        public readonly ReadOnlyMemory<byte> Data => buffer.Decoded;


        public void Dispose()
        {
            // The field is passed by ref, so the extension acts on the stored buffer rather than
            // on a copy of the struct.
            WelsaLio.Extensions.DisposableExtensions.NoBoxDisposeAndForget(ref buffer);
        }
    }

    /// <summary>
    /// Two shared boxed booleans that callers can reuse instead of boxing a bool each time.
    /// </summary>
    public static class BoxedCache
    {
        public static readonly CommunityToolkit.HighPerformance.Box<bool> True = true;
        public static readonly CommunityToolkit.HighPerformance.Box<bool> False = false;
    }
}
