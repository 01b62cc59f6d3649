/*
 * Entry point that dispatches to a command class chosen by the first argument.
 * SearchForCommandManagers scans this assembly for ICommandManager types marked with
 * LineCommandAttribute and registers each under its upper-cased name. Main looks that name up and
 * falls back to TIMESEEK when it is unknown. It then calls ParseCommandLine and Execute on one
 * lazily created instance. Exceptions from either call are logged rather than propagated, and the
 * log is closed before Main returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using ZelosDb.Commands;

namespace ZelosDb {
    /// <summary>
    /// Gives a command class the name used as first argument; only one is allowed per class, and
    /// subclasses do not inherit it.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
    sealed class LineCommandAttribute : Attribute
    {
        readonly string _command;
        
        public LineCommandAttribute(string command) 
        {
            _command = command;
        }

        public string Command {
            get {
                return _command;
            }
        }
    }

    public class Program
    {
        private class CommandManagerWrapper {
            private readonly string _name;
            private readonly Type _wrapperType;
            /// <summary>
            /// Compiled once per wrapper from Expression.New of the type, which needs a
            /// parameterless constructor and throws during registration otherwise.
            /// </summary>
            private readonly Func<ICommandManager> _wrapperCtorDelegate;
            /// <summary>
            /// Lazy creates the manager on first access and returns the same object afterwards, so
            /// state stored by ParseCommandLine is still there for Execute.
            /// </summary>
            private readonly Lazy<ICommandManager> _lazyManagerConstructor;

            public CommandManagerWrapper(string name, Type wrapperType) {
                _name = name;
                _wrapperType = wrapperType;
                _wrapperCtorDelegate = GenerateTypeCtor();
                _lazyManagerConstructor = new Lazy<ICommandManager>(_wrapperCtorDelegate);
            }

            private Func<ICommandManager> GenerateTypeCtor() {
                var wrapperCtorHelper = Expression.Lambda<Func<ICommandManager>>(Expression.New(_wrapperType));
                return wrapperCtorHelper.Compile();
            }

            public ICommandManager Manager {
                get {
                    return _lazyManagerConstructor.Value;
                }
            }

            public string Name {
                get {
                    return _name;
                }
            }
        }

        static Dictionary<string, CommandManagerWrapper> _commandManagers = new Dictionary<string, CommandManagerWrapper>();
        
        private static void SearchForCommandManagers() {
            // Starts empty, so a second Main in the same process registers the commands anew.
            _commandManagers.Clear();
            // Matches the interface by name; types without exactly one LineCommandAttribute are
            // skipped below.
            Type[] loadedTypes = Assembly.GetExecutingAssembly().GetTypes().Where(type => type.GetInterface("ICommandManager") != null).ToArray();

            foreach(Type manager in loadedTypes) {
                var attrs = manager.GetCustomAttributes(typeof(LineCommandAttribute), false);
                if (attrs.Length == 1)
                {
                    var lcAttr = (LineCommandAttribute)attrs[0];
                    // Names are stored upper-cased and Main upper-cases the argument, so "export"
                    // finds EXPORT; two classes with the same name make Add throw.
                    var lcName = lcAttr.Command.ToUpper();
                    _commandManagers.Add(lcName, new CommandManagerWrapper(lcName, manager));
                }
            }
        }

        public static void Main(string[] args)
        {
            CommandManagerWrapper commandManager = null;
            System.Collections.ObjectModel.ReadOnlyCollection<string> commandArgs = null;
            Logger.Initialize();
            Logger.Info("Arguments: " + String.Join(" ", args));
            SearchForCommandManagers();
            if (args.Length == 0) {
                Logger.Error("No arguments specified. Exiting");
                Logger.Dispose();
                return;
            }

            // An unknown first word keeps all arguments, so "job.xml" alone runs TIMESEEK with
            // job.xml as input, while "EXPORT job.xml" drops the command name.
            if(!_commandManagers.TryGetValue(args[0].ToUpper(), out commandManager)) {
                Logger.Warn("Invalid specified command specified. Assuming command is TIMESEEK");
                commandManager = _commandManagers["TIMESEEK"];
                commandArgs = args.ToList().AsReadOnly();
            } else {
                commandArgs = args.Skip(1).ToList().AsReadOnly();
            }

            Logger.Info("Starting command: " + commandManager.Name);
            try {
                commandManager.Manager.ParseCommandLine(commandArgs);
                commandManager.Manager.Execute();
            }
            catch(Exception e) {
                Logger.Error("Error while Zelos processing: " + e.ToString());
            }
            Logger.Dispose();
        }
    }
}
