/*
 * Runs the EXPORT command. ParseCommandLine resolves the input path, then Execute reads the export
 * settings from that XML file. Execute opens the database through the CZelos instance, converts
 * the settings with ToSExport, passes them to _Export and closes the connection. ParseCommandLine
 * must run first, because Execute reads _inputFile.
 */
using System;
using System.Collections.ObjectModel;
using WelsaLio.Zelos._Zelos;

namespace ZelosDb.Commands
{
    [LineCommand("EXPORT")]
    public class ExportCommandManager : ICommandManager
    {
        string _inputFile;
        CZelos _zelosObj;

        public ExportCommandManager() {
            _zelosObj = new CZelos();
        }

        public void ParseCommandLine(ReadOnlyCollection<string> args) {
            string _outputFile = "";
            if(args?.Count < 1) {
                throw new ArgumentException("Invalid number of parameters", "args");
            }

            // The derived output path is discarded, so this command writes no result file.
            Utilities.PrepareFilePaths(args[0], out _inputFile, out _outputFile);
        }

        public void Execute() {
            ExportZelosDbConfiguration exportConf = null;
            exportConf = Utilities.ReadXmlFile<ExportZelosDbConfiguration>(_inputFile);

            if(exportConf == null) {
                throw new ArgumentNullException("Empty zelos configuration");
            }

            if(exportConf.Connection == null) {
                throw new ArgumentNullException("Empty zelos connection configuration");
            }

            _zelosObj.OpenDbConnection(exportConf.Connection);

            _zelosObj._Export(exportConf.ToSExport());
            
            _zelosObj.CloseDbConnection();
        }
    }
}
