/*
 * XML and path helpers shared by the commands: they read a configuration, write a result, and
 * derive both absolute file paths from one argument.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace ZelosDb {
    public static class Utilities {

        /// <summary>
        /// Any failure, such as a missing file or XML that does not match T, is rethrown as
        /// "Invalid configuration file." with the cause kept as the inner exception.
        /// </summary>
        public static T ReadXmlFile<T>(string inputFile) {
            try {
                var xmlResult = new XmlSerializer(typeof(T));
                using(var fileInput = File.OpenRead(inputFile)) {
                    return (T)xmlResult.Deserialize(fileInput);
                }
            }
            catch(Exception xmlEx) {
                throw new Exception("Invalid configuration file.", xmlEx);
            }
        }

        public static void WriteXmlFile<T>(string outputFile, T data) {
            if(data == null) {
                throw new ArgumentNullException("data");
            }

            try {
                var namespaces = new XmlSerializerNamespaces();
                var xmlResult = new XmlSerializer(typeof(T));
            
                using(var fileOutput = File.Create(outputFile)) {
                    using(var writer = System.Xml.XmlWriter.Create(fileOutput, new System.Xml.XmlWriterSettings {Indent = true})) {
                        // Mapping the empty prefix to the empty namespace stops the serializer
                        // from adding its default xsi and xsd declarations to the root.
                        namespaces.Add("","");
                        xmlResult.Serialize(writer, data, namespaces);
                    }
                }
            }
            catch(Exception xmlException) {
                throw new Exception("Unable to write result file", xmlException);
            }
        }

        public static void PrepareFilePaths(string inputFile, out string absoluteInputFile, out string absoluteOutputFile) {
            absoluteInputFile = Path.GetFullPath(inputFile);
            // The output sits beside the input with _OUT appended, so conf.xml run from /data
            // gives /data/conf.xml and /data/conf.xml_OUT.
            absoluteOutputFile = Path.Combine(Path.GetDirectoryName(absoluteInputFile), Path.GetFileName(absoluteInputFile) + "_OUT");
            Logger.Info("Input file: " + absoluteInputFile + " -> Output file: " + absoluteOutputFile);
        }

    }
}
