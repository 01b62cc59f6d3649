/*
 * Holds the EXPORT settings that XmlSerializer reads from a root element named
 * ZelosDbConfiguration; any element missing from the file keeps the default shown here. ToSExport
 * turns these settings into the library's S_Export, so DateFrom must be written as yyyy-MM-dd.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using WelsaLio.Zelos._Zelos.modStructure;
using ZelosDb.Common;

namespace ZelosDb.Commands
{
    [XmlRoot(ElementName = "ZelosDbConfiguration")]
    public class ExportZelosDbConfiguration
    {
        public DatabaseConnection Connection = new DatabaseConnection();

        public string IDChannel = "";

        public int DaysNumber;
        public int FromMediaMgr = 1;
        public DatabaseConnection MediaManagerConnection = new DatabaseConnection();
        public string DateFrom = "2018-12-31";
        public int CalculateEpisodes;
        public int Release = 2;
        public int SortBy;
        [XmlArray("PathSubstList"), XmlArrayItem("PathSubst")]
        public List<string> PathSubsts = new List<string>();
    }
}
