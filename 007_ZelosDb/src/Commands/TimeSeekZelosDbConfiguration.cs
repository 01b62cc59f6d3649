/*
 * Settings for TIMESEEK, deserialized from a ZelosDbConfiguration root; any field left out of the
 * file keeps the default shown. FromDay chooses the seek range, CheckDb skips the seek, SaveToDb
 * becomes bSaveDB, and FromDate must be yyyy-MM-dd.
 */
using System.Xml.Serialization;
using WelsaLio.Zelos._Zelos.modStructure;
using ZelosDb.Common;

namespace ZelosDb.Commands
{
    [XmlRoot(ElementName = "ZelosDbConfiguration")]
    public class TimeSeekZelosDbConfiguration
    {
        public DatabaseConnection Connection = new DatabaseConnection();
        public int DailyRotation = 1;
        public string Days = "1111111";
        public int ID = 9487;
        public int IDArea = 2;
        public int IDDistrict;
        public int IDScheduler = 3166;
        public int IDTemplate = 1;
        public string LstSets = "168_20";
        public string LstTime = "150 151";
        public int TimeType = 2;
        public int FromDay = 1;
        public string FromDate = "2018-12-31";
        public bool SaveToDb = false;
        public bool CheckDb = false;
        public int IDCustomer;
        public int IDContract;
        public int AdvCategory;
        public int IDSubCategory;
        public int Priority;

    }
}
