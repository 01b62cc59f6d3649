/*
 * Settings for RICALCOLAOMAGGI, deserialized from a ZelosDbConfiguration root element. IDContract
 * selects the contract, and FirstDateRecalculate must be yyyy-MM-dd.
 */
using System.Xml.Serialization;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands {
    [XmlRoot(ElementName = "ZelosDbConfiguration")]
    public class RicalcolaOmaggiZelosDbConfiguration {
        public Common.DatabaseConnection Connection = new Common.DatabaseConnection();
        public int IDScheduler;
        public int IDContract;
        public string FirstDateRecalculate = "2018-12-31";
    }
}
