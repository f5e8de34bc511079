/*
 * Turns fixed-layout ASCII packets from a SerialHandler into FACPEvent objects and files them into
 * three bound lists. SetSerialListener subscribes to PacketReady. Each packet then goes through
 * serialHandler_PacketReady into AddPacketEvent, which reads fields at fixed byte offsets of the
 * handler's BufferData, and the handler is reset afterwards. The last date and time that parsed
 * are kept in fields and reused for later packets whose timestamp cannot be read. Every event that
 * parses fully lands in mainEventList, while the two-letter packet type decides whether the alarm
 * or trouble list is added to, pruned or cleared.
 */
using System;
using System.Text;

using MelbeLia;

namespace FacpListening
{
    class EventListsHandler
    {
        /// <summary>
        /// Date of the most recent packet whose date field parsed. It stays at its default of zero
        /// ticks until then, which the fallback in AddPacketEvent checks for.
        /// </summary>
        private DateTime _lastGoodDate;
        /// <summary>
        /// Time of day from the most recent packet whose time field parsed; like the date, it
        /// carries over from one packet to the next.
        /// </summary>
        private TimeSpan _lastGoodTime;

        public ThreadedBindingList<FACPEvent> mainEventList;
        public ThreadedBindingList<FACPEvent> alarmEventList;
        public ThreadedBindingList<FACPEvent> troubleEventList;

        public EventListsHandler()
        {
            this.mainEventList = new ThreadedBindingList<FACPEvent>();
            this.alarmEventList = new ThreadedBindingList<FACPEvent>();
            this.troubleEventList = new ThreadedBindingList<FACPEvent>();
        }

        private FACPEvent TestEvent()
        {
            FACPEvent result = new FACPEvent();
            
            result.CktID = 1;
            result.DevID = 1;
            result.EventClass = EventClasses.Alarm;
            result.EventCode = EventCodes.DeviceAlarm;
            result.EventSeqNo = 0;
            result.NwNode = 0;
            result.PointDescriptor = "Test event";

            return result;
        }

        /// <summary>
        /// Each call adds another subscription, so calling it twice for the same handler would
        /// process every packet twice.
        /// </summary>
        public void SetSerialListener(SerialHandler serialHandler)
        {
            serialHandler.PacketReady += new EventHandler(serialHandler_PacketReady);
        }

        
        private int ChompInt(byte[] buffer, int offset, int length)
        {
            // Convert.ToInt32 accepts surrounding spaces and a sign, so " 7" gives 7. Any other
            // non-digit throws FormatException, which serialHandler_PacketReady logs before
            // dropping the packet.
            return Convert.ToInt32(ChompString(buffer, offset, length));
        }

        private string ChompString(byte[] buffer, int offset, int length)
        {
            return (new ASCIIEncoding()).GetString(buffer, offset, length);
        }

        /// <summary>
        /// A packet with a non-digit field is logged and dropped; either way the handler is reset
        /// so the next packet comes in.
        /// </summary>
        private void serialHandler_PacketReady(object sender, EventArgs e)
        {
            SerialHandler sH = sender as SerialHandler;
            try
            {
                AddPacketEvent(sH, e);
            }
            catch (FormatException ex)
            {
                Log.WarnException(string.Format("Event packet was not recognized ({0}).", ChompString(sH.BufferData, 0, sH.BufferData.Length)), ex);
            }
            finally
            {
                sH.ResetState();
            }
        }

        private void AddPacketEvent(object sender, EventArgs e)
        {
            FACPEvent newEvent = new FACPEvent();
            SerialHandler sH = sender as SerialHandler;
            byte[] dataBuffer = sH.BufferData;
            // The first two bytes are the packet type that the switch at the end maps to an event
            // class and a list action.
            string eventType = ChompString(dataBuffer, 0, 2);
            bool chompedDate = false;
            bool chompedTime = false;

            // The time is hh at 32, mm at 35 and ss at 38, so digits 14, 05 and 09 give 14:05:09.
            // The date is the month at 20, the day at 23 and a two-digit year at 26 with 2000
            // added. Each field is assigned only after its value is fully built.
            try
            {
                // Event time, read first so that a bad date does not keep a good time out
                _lastGoodTime = new TimeSpan(ChompInt(dataBuffer, 32, 2)
                                            , ChompInt(dataBuffer, 35, 2)
                                            , ChompInt(dataBuffer, 38, 2));
                // Set only after _lastGoodTime is assigned. If the time read throws, the date is
                // never tried and both flags stay false.
                chompedTime = true;
                // Event date
                _lastGoodDate = new DateTime(ChompInt(dataBuffer, 26, 2) + 2000
                                            , ChompInt(dataBuffer, 20, 2)
                                            , ChompInt(dataBuffer, 23, 2));
                chompedDate = true;
            }
            catch (ArgumentOutOfRangeException argEx)
            {
                string msgDate = Hex.BytesToAscii(dataBuffer, 20, 8);
                string msgTime = Hex.BytesToAscii(dataBuffer, 32, 8);

                string msg = string.Format("Event date was not recognized " +
                    "({0})."
                    , msgDate
                    , msgTime);
                Log.WarnException(msg, argEx);

                // An unparsed date keeps the previous packet's date, so the timestamp borrows the
                // date of the last good packet.
                if (!chompedDate)
                {
                    // Failed to parse the date. If the previous date is still 
                    // all zeroes, assume the date is today.
                    if (_lastGoodDate.Ticks == 0)
                    {
                        _lastGoodDate = DateTime.Today;
                    }
                }

                DateTime time = DateTime.Now;
                if (!chompedTime)
                {
                    // Failed to parse the time. If the previous time is still
                    // zeroes, assume the time is now.
                    if (_lastGoodTime.Ticks == 0)
                    {
                        _lastGoodTime = new TimeSpan(time.Hour, time.Minute, time.Second);
                    }
                }
            }

            // Combine times
            newEvent.TimeStamp = new DateTime(_lastGoodDate.Year, _lastGoodDate.Month, _lastGoodDate.Day
                                                , _lastGoodTime.Hours, _lastGoodTime.Minutes, _lastGoodTime.Seconds, DateTimeKind.Local);

            // Circuit and device IDs
            string eventCircuit = ChompString(dataBuffer, 13, 7);
            // The 7-byte field at offset 13 decides the IDs. With a colon, two circuit digits come
            // before it and four device digits after it, so "01:0023" gives circuit 1, device 23.
            // With "Ckt", only the last two characters are the circuit; with "Grp", only the last
            // three are the group. Anything else leaves all three IDs at 0.
            if (eventCircuit.Contains(":"))
            {
                newEvent.CktID = Convert.ToInt32(eventCircuit.Substring(0, 2));
                newEvent.DevID = Convert.ToInt32(eventCircuit.Substring(3, 4));
                newEvent.GrpID = 0;
            }
            else
                if (eventCircuit.Contains("Ckt"))
                {
                    newEvent.CktID = Convert.ToInt32(eventCircuit.Substring(5, 2));
                    newEvent.DevID = 0;
                    newEvent.GrpID = 0;
                }
                else
                    if (eventCircuit.Contains("Grp"))
                    {
                        newEvent.CktID = 0;
                        newEvent.DevID = 0;
                        newEvent.GrpID = Convert.ToInt32(eventCircuit.Substring(4, 3));
                    }
                    else
                    {
                        newEvent.CktID = 0;
                        newEvent.DevID = 0;
                        newEvent.GrpID = 0;
                    }

            // Network Node ID
            if (dataBuffer[8] == 'N')
            {
                // Only when byte 8 is 'N' are the three bytes after it read as the node number.
                newEvent.NwNode = ChompInt(dataBuffer, 9, 3);
            }
            else
            {
                newEvent.NwNode = 0;
            }

            // Sequence number
            newEvent.EventSeqNo = ChompInt(dataBuffer, 3, 4);

            // Event Code
            newEvent.EventCode = (EventCodes)ChompInt(dataBuffer, 42, 3);

            // Point descriptor
            newEvent.PointDescriptor = ChompString(dataBuffer, 84, 40).Replace("\0", "");
       

            // A type not listed here leaves EventClass at its default and changes no list, but the
            // event still goes to mainEventList.
            switch (eventType)
            {
                // ALARM
                case "AL":
                    newEvent.EventClass = EventClasses.Alarm;
                    alarmEventList.Add(newEvent);
                    break;
                // TROUBLE
                case "TR":
                    newEvent.EventClass = EventClasses.Trouble;
                    troubleEventList.Add(newEvent);
                    break;
                case "RN":
                    newEvent.EventClass = EventClasses.ReturnToNormal;
                    // A return to normal is not added to the trouble list; instead RemoveCktDev is
                    // called with the parsed circuit and device.
                    troubleEventList.RemoveCktDev(newEvent.CktID, newEvent.DevID);
                    break;
                case "ST":
                    newEvent.EventClass = EventClasses.Startup;
                    // A startup clears the alarm list, but the trouble list is left as it was.
                    alarmEventList.Clear();

                    break;
                case "PA":
                    newEvent.EventClass = EventClasses.Prealarm;
                    break;
                case "SP":
                    newEvent.EventClass = EventClasses.Supervisory;
                    break;
                case "UA":
                    newEvent.EventClass = EventClasses.UserAction;
                    break;
                case "IN":
                    newEvent.EventClass = EventClasses.Information;
                    break;
            }

            mainEventList.Add(newEvent);
        }
    }
}
