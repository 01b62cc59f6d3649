/*
 * Connection settings read from each command's XML; ToSConnection maps them onto a MySQL
 * S_Connection.
 */
using WelsaLio.Zelos._Zelos.modStructure;
using WelsaLio.Db;

namespace ZelosDb.Common
{
    public class DatabaseConnection
    {
        public string Server = "192.168.14.14";
        public string Schema = "millennium2";
        public string Prefix = "ze";
        public string User = "root";
        public string Password;
    }
}
