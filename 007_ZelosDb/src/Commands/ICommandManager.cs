/*
 * Every command class implements this: ParseCommandLine first, then Execute.
 */
using System.Collections.ObjectModel;

namespace ZelosDb.Commands {
    interface ICommandManager {
        void ParseCommandLine(ReadOnlyCollection<string> args);
        void Execute();
    }
}
