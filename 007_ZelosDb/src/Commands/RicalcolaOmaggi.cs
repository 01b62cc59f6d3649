/*
 * Runs the RICALCOLAOMAGGI command. It loads a contract ID and a recalculation date from the XML
 * input file, opens the database through CZelos, calls MettiOmaggioaContratto for that contract
 * and closes the connection. It then writes or removes the output file next to the input. The
 * paths come from ParseCommandLine, so that method must be called before Execute.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Xml.Serialization;
using ZelosDb.Common;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands {
    [LineCommand("RICALCOLAOMAGGI")]
    public class RicalcolaOmaggi : ICommandManager {
        string _inputFile;
        string _outputFile;
        CZelos _zelosObj;

        public RicalcolaOmaggi() {
            _zelosObj = new CZelos();
        }

        public void ParseCommandLine(ReadOnlyCollection<string> args) {
            if(args?.Count < 1) {
                throw new ArgumentException("Invalid number of parameters", "args");
            }

            Utilities.PrepareFilePaths(args[0], out _inputFile, out _outputFile);
        }
        public void Execute() {
            List<string> resultData = new List<string>();
            RicalcolaOmaggiZelosDbConfiguration data = null;
            data = Utilities.ReadXmlFile<RicalcolaOmaggiZelosDbConfiguration>(_inputFile);
            if(data == null) {
                throw new ArgumentNullException("Empty zelos configuration");
            }

            if(data.Connection == null) {
                throw new ArgumentNullException("Empty zelos connection configuration");
            }
            
            // The date is parsed before connecting, so a value not shaped yyyy-MM-dd aborts with
            // FormatException and the database is never opened.
            DateTime selectedDate = DateTime.ParseExact(data.FirstDateRecalculate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            
            _zelosObj.OpenDbConnection(data.Connection);

            //esegui calcolo omaggi
            _zelosObj.MettiOmaggioaContratto(data.IDContract);
            _zelosObj.CloseDbConnection();
            // The lines are joined by newlines and written only when there are any; otherwise the
            // output file is deleted, which does nothing if it does not exist.
            if(resultData != null && resultData.Count > 0) {
                File.WriteAllText(_outputFile, String.Join("\n", resultData));
            } else {
                File.Delete(_outputFile);
            }
        }
    }
}
