/*
 * Settings for MATERIALROTATION, read from a ZelosDbConfiguration root. FirstDateRecalculate must
 * be yyyy-MM-dd and keeps its default when the element is absent.
 */
using System.Xml.Serialization;
using ZelosDb.Common;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands {
    [XmlRoot(ElementName = "ZelosDbConfiguration")]
    public class MaterialRotationZelosDbConfiguration {
        public DatabaseConnection Connection = new DatabaseConnection();
        public int IDScheduler;
        public string FirstDateRecalculate = "2018-12-31";
    }
}
