/*
 * Extension methods that link this program's XML settings with the CZelos library. They convert
 * connection and export settings into library structures, and they open and close the database on
 * a CZelos instance. Commands call OpenDbConnection before any CZelos work and CloseDbConnection
 * after it.
 */
using System;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;
using ZelosDb.Common;
using ZelosDb.Commands;

namespace ZelosDb {
    public static class ZelosUtilitiesExt {
        public static S_Connection ToSConnection(this DatabaseConnection config) {
            S_Connection scon = new S_Connection();
            // The type is always MySql and the port always 3306; the XML can set neither.
            scon.Type = WelsaLio.Db.EnumType.MySql;
            scon.Server = config.Server;
            scon.Schema = config.Schema;
            scon.Prefix = config.Prefix;
            scon.User = config.User;
            scon.Pwd = config.Password;
            scon.Port = 3306;                                                                
            return scon;
        }

        public static void OpenDbConnection(this CZelos zelosObj, DatabaseConnection config) {
            zelosObj._Connection = config.ToSConnection();
            zelosObj._Table_InitName();
            // A false return becomes an exception whose inner exception is the library's _DB_Err,
            // or null when _DB is not set.
            if(!zelosObj._OpenDB()) {
                throw new Exception("Unable to open database", zelosObj._DB?._DB_Err);
            }
        }

        public static void CloseDbConnection(this CZelos zelosObj) {
            zelosObj._CloseDB();
            // A fresh S_Connection replaces the old settings, so the credentials do not stay on
            // the object after closing.
            zelosObj._Connection = new S_Connection();
        }

        public static S_Export ToSExport(this ExportZelosDbConfiguration exportConf) {
            S_Export exportData = new S_Export();
            exportData.idChannel = exportConf.IDChannel;
            exportData.DaysNumber = exportConf.DaysNumber;
            exportData.dDateFrom = DateTime.ParseExact(exportConf.DateFrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
            // Casting an int to an enum accepts any value, so FromMediaMgr passes through
            // unchecked; DateFrom above must be yyyy-MM-dd or ParseExact throws.
            exportData.FromMediaMgr = (WelsaLio.Zelos._Zelos.modEnum.EnumFromMediaManager)exportConf.FromMediaMgr;
            exportData.oConnectionMediaMgr = exportConf.MediaManagerConnection.ToSConnection();
            exportData.oConnectionMediaMgr.TimeOut = 3;
            exportData.iCalculateEpisodes = exportConf.CalculateEpisodes;
            exportData.SortBy = exportConf.SortBy;
            exportData.Release = exportConf.Release;
            exportData.vPathSubst = exportConf.PathSubsts.ToArray();
            return exportData;
        }
    }
}
