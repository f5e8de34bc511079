using System;
using MelbeLia;

namespace FacpListening
{
    /// <summary>
    /// One event the panel reported, as EventListsHandler reads it from a packet.
    /// </summary>
    public class FACPEvent
    {
        public int CktID { get; set; }
        public int DevID { get; set; }
        public int GrpID { get; set; }
        public int NwNode { get; set; }
        public int EventSeqNo { get; set; }
        public EventClasses EventClass { get; set; }
        public EventCodes EventCode { get; set; }
        public string PointDescriptor { get; set; }
        public DateTime TimeStamp { get; set; }
    }
}
