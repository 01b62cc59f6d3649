/*
 * Runs the MATERIALROTATION command. It reads a scheduler ID and a start date from the XML input
 * file, has CZelos compute the material rotation over an open database connection, and writes the
 * returned lines to the output file beside the input. ParseCommandLine must run before Execute,
 * which relies on both stored paths.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands {
    [LineCommand("MATERIALROTATION")]
    public class MaterialRotationManager : ICommandManager {
        string _inputFile;
        string _outputFile;
        CZelos _zelosObj;

        public MaterialRotationManager() {
            _zelosObj = new CZelos();
        }

        public void ParseCommandLine(ReadOnlyCollection<string> args) {
            if(args?.Count < 1) {
                throw new ArgumentException("Invalid number of  parameters", "args");
            }

            Utilities.PrepareFilePaths(args[0], out _inputFile, out _outputFile);
        }

        public void Execute() {
            List<string> resultData = new List<string>();
            MaterialRotationZelosDbConfiguration data = null;
            data = Utilities.ReadXmlFile<MaterialRotationZelosDbConfiguration>(_inputFile);
            if(data == null) {
                throw new ArgumentNullException("Empty zelos configuration");
            }

            if(data.Connection == null) {
                throw new ArgumentNullException("Empty zelos connection configuration");
            }
            
            // The date is parsed before the connection opens, so a date not in yyyy-MM-dd form
            // throws FormatException without touching the database.
            DateTime selectedDate = DateTime.ParseExact(data.FirstDateRecalculate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            
            _zelosObj.OpenDbConnection(data.Connection);
            _zelosObj._TimeSeek_MaterialRotation(data.IDScheduler, selectedDate, ref resultData);
            _zelosObj.CloseDbConnection();

            // The lines are joined by a newline with none at the end, so ["a","b"] becomes two
            // lines. With no lines, any existing output file is deleted, and File.Delete does
            // nothing if that file is absent.
            if(resultData != null && resultData.Count > 0) {
                File.WriteAllText(_outputFile, String.Join("\n", resultData));
            } else {
                File.Delete(_outputFile);
            }
        }
    }
}
