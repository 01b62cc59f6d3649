/*
 * The TIMESEEK result written to the output file: the library's message, plus contract times
 * listed under ContractTimeList as ContractTime elements.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using WelsaLio.Zelos._Zelos.modStructure;

namespace ZelosDb.Commands
{
    public class ZelosDbResult
    {
        public string ResultMessage;
        [XmlArray("ContractTimeList"), XmlArrayItem("ContractTime")]
        public List<S_ContractTime> ContractTimeList;

        public ZelosDbResult() {
            ContractTimeList = new List<S_ContractTime>();
        }
    }
    
}
