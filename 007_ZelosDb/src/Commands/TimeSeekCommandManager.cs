/*
 * Runs the TIMESEEK command, which Program also picks when the first argument names no known
 * command. Execute reads a TimeSeekZelosDbConfiguration, and ExecuteZelosProcessing wraps
 * ZelosTimeSeek between opening and closing the database. The returned ZelosDbResult is then
 * serialized as XML to the output path. ZelosTimeSeek maps the flat configuration onto seek
 * parameters, a scheduler detail and a contract time template. FromDay, TimeType and CheckDb
 * decide which CZelos calls it makes.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Globalization;
using ZelosDb.Common;
using WelsaLio.Zelos._Zelos;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands
{
    [LineCommand("TIMESEEK")]
    public class TimeSeekCommandManager : ICommandManager
    {
        CZelos _zelosObj;
        string _inputFile;
        string _outputFile;
        public TimeSeekCommandManager()
        {
            _zelosObj = new CZelos();
        }
        /// <summary>
        /// Builds the library inputs, runs the seek and returns its message and contract times;
        /// every path ends by calling MettiOmaggioaScheduler for the configured scheduler and
        /// contract.
        /// </summary>
        ZelosDbResult ZelosTimeSeek(TimeSeekZelosDbConfiguration config)
        {
            ZelosDbResult result = new ZelosDbResult();
            S_TimeSeek timeSeekParams = new S_TimeSeek();
            S_ContractSchedulerDetail detail = new S_ContractSchedulerDetail();
            S_ContractTime conTime = new S_ContractTime();

            timeSeekParams.Mode = WelsaLio.Zelos._Zelos.modEnum.EnumTimeSeekMode.Normal;
            // Values below 2 give Manual and values of 2 or more give Daily; 3 is then overridden
            // to BackToDate, so FromDay 1 is Manual, 3 is BackToDate and 4 is Daily.
            if(config.FromDay < 2) { //recalculation from yesterday or from today
                timeSeekParams.SeekRange = WelsaLio.Zelos._Zelos.modEnum.EnumTimeSeekRange.Manual;
            } else {
                timeSeekParams.SeekRange = WelsaLio.Zelos._Zelos.modEnum.EnumTimeSeekRange.Daily;
            }

            if(config.FromDay == 3) { //recalculation from specific day
                timeSeekParams.SeekRange = WelsaLio.Zelos._Zelos.modEnum.EnumTimeSeekRange.BackToDate;
                // DateTime.Parse here follows the current culture, while the ParseExact of the
                // same FromDate below requires yyyy-MM-dd; when FromDay is 3, both must succeed.
                timeSeekParams.dFirstDateRecalculate = DateTime.Parse(config.FromDate);
            }
            timeSeekParams.dDate = new DateTime();
            timeSeekParams.bSaveDB = config.SaveToDb;

            detail.DailyRotation = config.DailyRotation;
            detail.Days = config.Days;
            detail.ID = config.ID;
            detail.IDArea = config.IDArea;
            detail.IDDistrict = config.IDDistrict;
            detail.IDScheduler = config.IDScheduler;
            detail.IDTemplate = config.IDTemplate;
            detail.LstSets = config.LstSets;
            detail.LstTime = config.LstTime;
            detail.TimeType = config.TimeType;

            // This is parsed for every FromDay value, so FromDate must always be yyyy-MM-dd or the
            // command fails with FormatException.
            conTime.Date = DateTime.ParseExact(config.FromDate, "yyyy-MM-dd", CultureInfo.InvariantCulture);
            conTime.IDArea = config.IDArea;
            conTime.ID = 0;
            conTime.IDAdvCategory = config.AdvCategory;
            conTime.IDContract = config.IDContract;
            conTime.IDCustomer = config.IDCustomer;
            conTime.IDMaterial = 0;
            conTime.IDSchedulerDet = config.ID;
            conTime.IDSubCategory = config.IDSubCategory;
            conTime.Position = 0;
            conTime.Priority = config.Priority;

            // Only for TimeType 1 with a Daily range and CheckDb off, the contract time list is
            // first filled from LstTime. Because the next block also runs in that case,
            // MettiOmaggioaScheduler runs once here and again after _TimeSeek.
            if(config.TimeType == 1 && timeSeekParams.SeekRange == WelsaLio.Zelos._Zelos.modEnum.EnumTimeSeekRange.Daily && !config.CheckDb) {
                _zelosObj._TimeSeek_LoadContractTime_From_LstTime(ref detail, ref result.ContractTimeList, conTime);
                _zelosObj.MettiOmaggioaScheduler(config.IDScheduler, conTime.IDContract); 
            }

            // With CheckDb on, no seek runs, ContractTimeList stays empty and the message is
            // fixed.
            if(!config.CheckDb) {
                //Esegui timeseek
                _zelosObj._TimeSeek(timeSeekParams, ref detail, ref result.ContractTimeList);

                //Server restituisce stringa risultato
                result.ResultMessage = detail.Result;
                
                //esegui calcolo omaggi
                _zelosObj.MettiOmaggioaScheduler(config.IDScheduler, conTime.IDContract);            
            } else {
                _zelosObj.MettiOmaggioaScheduler(config.IDScheduler, conTime.IDContract); 
                result.ResultMessage = "CheckDB only";          
            }

            return result;
        }
        /// <summary>
        /// Opens the connection from config.Connection, runs the seek and then closes, so
        /// ZelosTimeSeek always runs against that connection.
        /// </summary>
        ZelosDbResult ExecuteZelosProcessing(TimeSeekZelosDbConfiguration config)
        {
            _zelosObj.OpenDbConnection(config.Connection);
            ZelosDbResult res = ZelosTimeSeek(config);
            _zelosObj.CloseDbConnection();

            return res;
        }

        public void ParseCommandLine(ReadOnlyCollection<string> args) {
            if(args?.Count < 1) {
                throw new ArgumentException("Invalid number of parameters", "args");
            }
            Utilities.PrepareFilePaths(args[0], out _inputFile, out _outputFile);
        }
        public void Execute() {
            TimeSeekZelosDbConfiguration config = null;
            ZelosDbResult res= null;
            config = Utilities.ReadXmlFile<TimeSeekZelosDbConfiguration>(_inputFile);
            if(config == null) {
                throw new ArgumentNullException("Empty zelos configuration");
            }

            if(config.Connection == null) {
                throw new ArgumentNullException("Empty zelos connection configuration");
            }

            res = ExecuteZelosProcessing(config);
            Utilities.WriteXmlFile(_outputFile, res);
        }
    }
}
