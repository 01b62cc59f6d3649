/*
 * Reports facts about the running program taken from the entry assembly: its file location,
 * product name and product version, plus a helper that runs an external executable and captures
 * its output. Values are computed lazily and cached in static fields. ProductName and
 * ProductVersion fall back from assembly attributes to the file's version resource, and then to
 * derived or fixed values. The locked members share _syncRoot and call one another while holding
 * it (ProductName → GetVersionInfo → GetMainType), which works because Monitor locks are
 * reentrant.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace WelsaLio
{
	public static class Application
	{
		/// <summary>
		/// Null until a read finds an entry assembly; a null result is not cached, so later reads
		/// try again.
		/// </summary>
		private static string? _executablePath;
		public static string? ExecutablePath
		{
			get
			{
				if(_executablePath == null)
				{
					var assembly = Assembly.GetEntryAssembly();
					if(assembly != null)
					{
						var codeBase = assembly.CodeBase;
						var uri = new Uri(codeBase);
						if (uri.IsFile)
						{
							// Uri treats a '#' in a file path as the start of a fragment, so
							// LocalPath alone would cut the name there; appending the unescaped
							// Fragment, which keeps its '#', restores the full path.
							_executablePath = uri.LocalPath + Uri.UnescapeDataString(uri.Fragment);
						}
						else
						{
							_executablePath = uri.ToString();
						}
					}
				}
				return _executablePath;
			}
		}

		private static string? _productName;
        private static string? _productVersion;
        private static FileVersionInfo? _versionInfo;
        private static Type? _mainType;
        private static readonly object _syncRoot = new object();
        /// <summary>
        /// Returns the type through which the entry point method was reflected, or null when there
        /// is no entry assembly.
        /// </summary>
        private static Type? GetMainType()
        {
            lock (_syncRoot)
            {
                if (_mainType == null)
                {
                    var entryAssembly = Assembly.GetEntryAssembly();
                    if (entryAssembly != null)
                    {
                        _mainType = entryAssembly.EntryPoint!.ReflectedType;
                    }
                }
            }

            return _mainType;
        }
        /// <summary>
        /// Reads the version resource of the module holding the main type, falling back to
        /// ExecutablePath; if neither is available it stays null and is retried on the next call.
        /// </summary>
        private static FileVersionInfo? GetVersionInfo()
        {
            lock (_syncRoot)
            {
                if (_versionInfo == null)
                {
                    var mainType = GetMainType();
                    if (mainType != null)
                    {
                        _versionInfo = FileVersionInfo.GetVersionInfo(mainType.Module.FullyQualifiedName);
                    }
                    else if (Application.ExecutablePath is { } path)
                    {
                        _versionInfo = FileVersionInfo.GetVersionInfo(path);
                    }
                }
            }

            return _versionInfo;
        }
        /// <summary>
        /// Tries these sources in order: AssemblyProductAttribute, the trimmed version-resource
        /// ProductName, the last namespace segment of the main type, then the main type's name.
        /// Each step runs only if the earlier ones left null or empty, and if all fail the chain
        /// repeats on the next read.
        /// </summary>
        public static string? ProductName
        {
            get
            {
                lock (_syncRoot)
                {
                    if (_productName == null)
                    {
                        var entryAssembly = Assembly.GetEntryAssembly();
                        if (entryAssembly != null)
                        {
                            var assemblyProductAttributes = entryAssembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false);

                            if (assemblyProductAttributes != null && assemblyProductAttributes.Length > 0)
                            {
                                _productName = ((AssemblyProductAttribute)assemblyProductAttributes[0]).Product;
                            }
                        }
                        if (_productName == null || _productName.Length == 0)
                        {
                            _productName = GetVersionInfo()?.ProductName;
                            if (_productName != null)
                            {
                                _productName = _productName.Trim();
                            }
                        }
                        if (_productName == null || _productName.Length == 0)
                        {
                            var mainType = GetMainType();
                            if (mainType != null)
                            {
                                var mainTypeNamespace = mainType.Namespace;
                                if (!string.IsNullOrEmpty(mainTypeNamespace))
                                {
                                    var lastDot = mainTypeNamespace.LastIndexOf(".");
                                    // Example: for namespace "Alpha.Beta", lastDot is 5, which is
                                    // less than 9, so the result is "Beta"; a namespace without a
                                    // dot is used whole.
                                    if ((lastDot != -1) && (lastDot < (mainTypeNamespace.Length - 1)))
                                    {
                                        _productName = mainTypeNamespace.Substring(lastDot + 1);
                                    }
                                    else
                                    {
                                        _productName = mainTypeNamespace;
                                    }
                                }
                                else
                                {
                                    _productName = mainType.Name;
                                }
                            }
                        }
                    }
                }

                return _productName;
            }
        }
		/// <summary>
		/// Follows the ProductName pattern using AssemblyInformationalVersionAttribute, then the
		/// version resource; the final "0.0.0" default means this getter never returns null or
		/// empty.
		/// </summary>
		public static string? ProductVersion
		{
			get
			{
				lock (_syncRoot)
				{
					if (_productVersion == null)
					{
						var entryAssembly = Assembly.GetEntryAssembly();
						if (entryAssembly != null)
						{
							var assemblyFileVersionAttributes = entryAssembly.GetCustomAttributes(
								typeof(AssemblyInformationalVersionAttribute), false);
							
							if (assemblyFileVersionAttributes != null && assemblyFileVersionAttributes.Length > 0)
							{
								_productVersion = ((AssemblyInformationalVersionAttribute) assemblyFileVersionAttributes[0]).InformationalVersion;
							}
						}

						if (_productVersion == null || _productVersion.Length == 0)
						{
							_productVersion = GetVersionInfo()?.ProductVersion;
							if (_productVersion != null)
							{
								_productVersion = _productVersion.Trim();
							}
						}

						if (_productVersion == null || _productVersion.Length == 0)
						{
							_productVersion = "0.0.0";
						}
					}
				}
				return _productVersion;
			}
		}

		/// <summary>
		/// Starts cmd directly as an executable file, with no shell and no arguments, and returns
		/// what it writes to standard output; standard error is not captured.
		/// </summary>
		[Obsolete("Modificare per supportare anche l' esecuzione di comandi linux")]
		public static string? Shell(string cmd)
		{
			var process = new Process()
			{
				StartInfo = new ProcessStartInfo
				{
					FileName = cmd,
					RedirectStandardOutput = true,
					UseShellExecute = false,
					CreateNoWindow = true,
				}
			};
			process.Start();
			// Reading to the end before WaitForExit matters: waiting first could block forever
			// once the child fills the redirected pipe and stalls on writing.
			string result = process.StandardOutput.ReadToEnd();
			process.WaitForExit();
			return result;
		}
	}
}
