/*
 * Maps event codes to display text and an event class, where the text can differ by firmware
 * version, and maps each event class to a pair of colors. Event keeps a dictionary of
 * VersionedEventInfo entries keyed by version number, with ALL as the fallback key when a version
 * has no entry of its own. EventInfo holds one static table of Event values keyed by EventCodes.
 * Its public GetText and GetEventClass turn version 0 into 2, look the code up, and let Event pick
 * the entry for that version. A FirmwareInfo is reduced to version 1 or 2 by comparing its version
 * with 6.0.5.
 */
using System;
using System.Collections.Generic;
using FacpCommon;
using System.Drawing;

namespace MelbeLia
{
    /// <summary>
    /// Pairs a description with the event class reported for it; the one-argument constructor uses
    /// Native as the class.
    /// </summary>
    internal struct VersionedEventInfo
    {
        public string Text { get; private set; }
        public EventClasses EventClass { get; private set; }

        /// <summary>
        /// Chaining to this() sets the auto-properties' backing fields first, which a struct
        /// constructor must do before assigning properties.
        /// </summary>
        public VersionedEventInfo(string text, EventClasses eventClass)
            : this()
        {
            Text = text;
            EventClass = eventClass;
        }

        public VersionedEventInfo(string text)
            : this(text, EventClasses.Native)
        {
            // do nothing
        }
    }

    /// <summary>
    /// Holds the descriptions of one event code for several firmware versions in a dictionary keyed
    /// by version number, with ALL as a catch-all key.
    /// </summary>
    internal struct Event
    {
        /// <summary>
        /// Key that matches any version without an entry of its own. It must equal EventInfo.ALL,
        /// because the table builds entries with that constant while GetKey looks for this one.
        /// </summary>
        private const int ALL = -1;
        /// <summary>
        /// Returned by GetKey when neither the version nor ALL is present. The table never uses
        /// this value as a key.
        /// </summary>
        private const int NO_KEY = -99;

        public IDictionary<int, VersionedEventInfo> Info { get; private set; }

        public Event(int version, string text, EventClasses eventClass)
            : this()
        {
            this.Info = new Dictionary<int, VersionedEventInfo>();
            // Creates the dictionary before the first Add, so every Event built with a constructor
            // has a non-null Info.
            this.Add(version, text, eventClass);
        }

        public Event(int version, string text)
            : this(version, text, EventClasses.Native)
        {
            // do nothing more
        }

        /// <summary>
        /// Gives one text for every version, with the Native class.
        /// </summary>
        public Event(string text)
            : this(ALL, text, EventClasses.Native)
        {
            // do nothing more
        }

        /// <summary>
        /// Returns this struct by value, so each call yields a copy. Chaining such as new Event(0,
        /// a).Add(1, b) still fills a single table, because every copy shares the same Info
        /// dictionary. A version that is already present makes Dictionary.Add throw
        /// ArgumentException.
        /// </summary>
        public Event Add(int version, string text, EventClasses eventClass)
        {
            // A default Event has a null Info, so its first Add creates the dictionary.
            if (this.Info == null)
            {
                this.Info = new Dictionary<int, VersionedEventInfo>();
            }
            VersionedEventInfo info = new VersionedEventInfo(text, eventClass);
            Info.Add(version, info);
            return this;
        }

        /// <summary>
        /// Adds the text with the Native class and returns this struct, so further Add calls can
        /// chain.
        /// </summary>
        public Event Add(int version, string text)
        {
            this.Add(version, text, EventClasses.Native);
            return this;
        }

        /// <summary>
        /// Tries the exact version first, then ALL, then falls back to NO_KEY. For AckKeyPressed,
        /// version 2 finds "Comm Card Added", while version 1 has no entry and falls back to the
        /// ALL text "ACK Key Pressed".
        /// </summary>
        private int GetKey(int version)
        {
            if (Info.ContainsKey(version))
            {
                return version;
            }
            else if (Info.ContainsKey(Event.ALL))
            {
                return Event.ALL;
            }
            else
            {
                return Event.NO_KEY;
            }
        }

        public string GetText(int version)
        {
            int key = GetKey(version);
            if (key == Event.NO_KEY)
            {
                // Returning null lets EventInfo.GetText report the code and version as unknown.
                return null;
            }
            return Info[key].Text;
        }

        public EventClasses GetEventClass(int version)
        {
            int key = GetKey(version);
            if (key == Event.NO_KEY)
            {
                // With no matching key the class is Native, the same class given to any entry
                // added without one.
                return EventClasses.Native;
            }
            return Info[key].EventClass;
        }
    }
   
    /// <summary>
    /// Public static lookups that turn an event code and a firmware version into display text and
    /// an event class, plus a color pair for each class.
    /// </summary>
    public class EventInfo
    {
        /// <summary>
        /// Same value as Event.ALL; the table entries below are built with this constant.
        /// </summary>
        public const int ALL = -1;
        public const int NO_KEY = -99;

        /// <summary>
        /// Public, mutable static dictionary with no entry for Native. Indexing it with Native,
        /// which GetEventClass returns for most codes, throws KeyNotFoundException.
        /// </summary>
        public static IDictionary<EventClasses, ColorPair> Colors = new Dictionary<EventClasses, ColorPair>()
            {
                {EventClasses.Startup, new ColorPair(Color.Black, Color.LightGreen)},
                {EventClasses.Alarm, new ColorPair(Color.White, Color.Red)},
                {EventClasses.Trouble, new ColorPair(Color.Black, Color.Yellow)},
                {EventClasses.Prealarm, new ColorPair(Color.Black, Color.White)},
                {EventClasses.Supervisory, new ColorPair(Color.Black, Color.Thistle)},
                {EventClasses.ReturnToNormal, new ColorPair(Color.Black, Color.LightGreen)},
                {EventClasses.UserAction, new ColorPair(Color.Black, Color.White)},
                {EventClasses.Information, new ColorPair(Color.Black, Color.White)},
                {EventClasses.Releasing, new ColorPair(Color.Black, Color.LightSteelBlue)},
                {EventClasses.ReleaseValve, new ColorPair(Color.Black, Color.DeepSkyBlue)},
            };


        /// <summary>
        /// Built once when the class is initialized; a repeated key would make that initialization
        /// fail. Entries made with ALL give one text for every version, while chained Add calls
        /// give particular versions their own text. For example, SocketOverload reads "LDV Socket
        /// Short" for versions 1 and 2 and has its own text for 0, and UDACTAdded falls back to its
        /// ALL text for any version other than 1 or 2. The only classes other than Native in the
        /// table are Releasing and ReleaseValve, set on some version-2 entries.
        /// </summary>
        static IDictionary<EventCodes, Event> EventInfoTable = new Dictionary<EventCodes, Event>()
        {
            {EventCodes.PowerReset, new Event(ALL, "Power-Up Reset")},
            {EventCodes.QuickReset, new Event(ALL, "Key-Press Reset")},
            {EventCodes.ProgramModeEntered, new Event(ALL, "FACP Offline")},
            {EventCodes.ProgramModeExited, new Event(ALL, "FACP Online")},
            {EventCodes.PdcAdded, new Event(ALL, "PDC Added")},
            {EventCodes.PdcCommFail, new Event(ALL, "PDC Comm Fail")},
            {EventCodes.PdcCommOK, new Event(ALL, "PDC Comm OK")},
            {EventCodes.LcAdded, new Event(ALL, "LC Added")},
            {EventCodes.LcCommFail, new Event(ALL, "LC Comm Fail")},
            {EventCodes.LcCommOK, new Event(ALL, "LC Comm OK")},
            {EventCodes.CmAdded, new Event(ALL, "CM Added")},
            {EventCodes.CmCommFail, new Event(ALL, "CM Comm Fail")},
            {EventCodes.CmCommOK, new Event(ALL, "CM Comm OK")},
            {EventCodes.PcAdded, new Event(ALL, "PC Added")},
            {EventCodes.PcCommFail, new Event(ALL, "PC Comm Fail")},
            {EventCodes.PcCommOK, new Event(ALL, "PC Comm OK")},
            {EventCodes.MccRcAdded, new Event(ALL, "MCC RCs Added")},
            {EventCodes.MccRcRemoved, new Event(ALL, "MCC RCs Removed")},
            {EventCodes.CmRcAdded, new Event(ALL, "CM RCs Added")},
            {EventCodes.CmRcRemoved, new Event(ALL, "CM RCs Removed")},
            {EventCodes.NacShort, new Event(ALL, "NAC Short")},
            {EventCodes.NacOpen, new Event(ALL, "NAC Open")},
            {EventCodes.NACOverload, new Event(ALL, "NAC Overload")},
            {EventCodes.NACShortOK, new Event(ALL, "NAC Short OK")},
            {EventCodes.NACOpenOK, new Event(ALL, "NAC Open OK")},
            {EventCodes.NACOverloadOK, new Event(ALL, "NAC Overload OK")},
            {EventCodes.ACPowerFail, new Event(ALL, "AC Power Fail")},
            {EventCodes.ACPowerOK, new Event(ALL, "AC Power OK")},
            {EventCodes.DC24VFail, new Event(ALL, "DC 24V Fail")},
            {EventCodes.DC24VOK, new Event(ALL, "DC 24V OK")},
            {EventCodes.NoBattery, new Event(ALL, "No Battery")},
            {EventCodes.BatteryAdded, new Event(ALL, "Battery Added")},
            {EventCodes.LowBattery, new Event(ALL, "Low Battery")},
            {EventCodes.BatteryOK, new Event(ALL, "Battery OK")},
            {EventCodes.GroundFault, new Event(ALL, "Ground Fault")},
            {EventCodes.GroundOK, new Event(ALL, "Ground Normal")},
            {EventCodes.DeviceRemoved, new Event(ALL, "Device Removed")},
            {EventCodes.DeviceAdded, new Event(ALL, "Device Added")},
            {EventCodes.DeviceChanged, new Event(ALL, "Device Changed")},
            {EventCodes.DeviceFault, new Event(ALL, "Device Fault")},
            {EventCodes.DevicePreAlarm, new Event(ALL, "Device PreAlarm")},
            {EventCodes.MultipleDevices, new Event(ALL, "Multiple Devices At Address")},
            {EventCodes.OptoInputFault, new Event(ALL, "Opto-Input Fault")},
            {EventCodes.ZoneFault, new Event(ALL, "Zone Fault")},
            {EventCodes.ZoneOK, new Event(ALL, "Zone Normal")},
            {EventCodes.SLC1BShortCkt, new Event(ALL, "SLC 1 Short Circuit")},
            {EventCodes.SLC1AShortCkt, new Event(ALL, "SLC 1 Short Circuit")},
            {EventCodes.SLC1APOpenCkt, new Event(ALL, "SLC 1 Open Circuit")},
            {EventCodes.SLC1AMOpenCkt, new Event(ALL, "SLC 1 Open Circuit")},
            {EventCodes.SLC2BShortCkt, new Event(ALL, "SLC 2 Short Circuit")},
            {EventCodes.SLC2AShortCkt, new Event(ALL, "SLC 2 Short Circuit")},
            {EventCodes.SLC2APOpenCkt, new Event(ALL, "SLC 2 Open Circuit")},
            {EventCodes.SLC2AMOpenCkt, new Event(ALL, "SLC 2 Open Circuit")},
            {EventCodes.SLC1BShortCktOK, new Event(ALL, "SLC 1 Short Circuit OK")},
            {EventCodes.SLC1AShortCktOK, new Event(ALL, "SLC 1 Short Circuit OK")},
            {EventCodes.SLC1APOpenCktOK, new Event(ALL, "SLC 1 Open Circuit OK")},
            {EventCodes.SLC1AMOpenCktOK, new Event(ALL, "SLC 1 Open Circuit OK")},
            {EventCodes.SLC2BShortCktOK, new Event(ALL, "SLC 2 Short Circuit OK")},
            {EventCodes.SLC2AShortCktOK, new Event(ALL, "SLC 2 Short Circuit OK")},
            {EventCodes.SLC2APOpenCktOK, new Event(ALL, "SLC 2 Open Circuit OK")},
            {EventCodes.SLC2AMOpenCktOK, new Event(ALL, "SLC 2 Open Circuit OK")},
            {EventCodes.DeviceOK, new Event(ALL, "Device Normal")},
            {EventCodes.DeviceAlarm, new Event(ALL, "Device in Alarm")},
            {EventCodes.BatteryPolarityFault, new Event(ALL, "Battery Polarity Fault")},
            {EventCodes.BatteryPolarityOK, new Event(ALL, "Battery Polarity OK")},
            {EventCodes.BatteryShort, new Event(ALL, "Battery Fault")},
            {EventCodes.BatteryShortOK, new Event(ALL, "Battery Fault OK")},
            {EventCodes.DeviceDisabled, new Event(ALL, "Device Disabled")},
            {EventCodes.FlashCkecksumError, new Event(ALL, "Flash Checksum Error")},


            {EventCodes.UDACTCommFail, new Event(ALL, "UDACT Comm Fail")},
            {EventCodes.UDACTCommOK, new Event(ALL, "UDACT Comm OK")},
            {EventCodes.UDACTLineFail, new Event(ALL, "UDACT Line Fail")},
            {EventCodes.UDACTCallFail, new Event(ALL, "UDACT Call Fail")},
            {EventCodes.UDACTRemoved, new Event(ALL, "UDACT Removed")},
            {EventCodes.UDACTLineOK, new Event(ALL, "UDACT Line OK")},
            {EventCodes.UDACTCallOK, new Event(0, "UDACT Reserved").Add(1, "UDACT Call OK").Add(2, "UDACT Call OK")},
            {EventCodes.UDACTDisabled, new Event(0, "UDACT Reserved").Add(1, "UDACT ????????").Add(2, "UDACT Disabled")},
            {EventCodes.NACOpenFault, new Event(0, "UDACT Reserved").Add(1, "NAC Open Fault").Add(2, "NAC Open Fault")},
            {EventCodes.UDACTAdded, new Event(ALL, "UDACT Reserved").Add(1, "UDACT Added").Add(2, "UDACT Added")},
            {EventCodes.RCAdded, new Event(ALL, "RM Added")},
            {EventCodes.RCCommFail, new Event(ALL, "RM Comm Fail")},
            {EventCodes.RCCommOK, new Event(ALL, "RM Comm OK")},
            {EventCodes.LDVAdded, new Event(ALL, "LDV Added")},
            {EventCodes.LDVCommFail, new Event(ALL, "LDV Comm Fail")},
            {EventCodes.LDVCommOK, new Event(ALL, "LDV Comm OK")},
            {EventCodes.PointFailure, new Event(ALL, "LDV Point Fault")},
            {EventCodes.SocketOverload, new Event(0, "LED Socket 01 Short").Add(1, "LDV Socket Short").Add(2, "LDV Socket Short")},
            {EventCodes.SocketOK, new Event(0, "LED Socket 02 Short").Add(1, "LDV Socket OK").Add(2, "LDV Socket OK")},
            {EventCodes.GroupDisabled, new Event(0, "LED Socket 03 Short").Add(1, "Group Disabled").Add(2, "Group Disabled")},
            {EventCodes.BatteryChargeFail, new Event(0, "LED Socket 04 Short").Add(1, "Bat Charge Fail").Add(2, "Battery Charge Fault")},
            {EventCodes.BatteryChargeOK, new Event(0, "LED Socket 05 Short").Add(1, "Bat Charge OK").Add(2, "Battery Charge OK")},
            {EventCodes.SupervisoryTrip, new Event(0, "LED Socket 06 Short").Add(1, "Supv Trip").Add(2, "Supervisory Trip")},
            {EventCodes.SupervisoryReset, new Event(0, "LED Socket 07 Short").Add(1, "Supv Reset").Add(2, "Supervisory Reset")},
            {EventCodes.MccRcsOK, new Event(0, "LED Socket 08 Short").Add(1, "MCC RCs OK").Add(2, "MCC RCs OK")},
            {EventCodes.ZoneAlarm, new Event(0, "LED Socket 09 Short").Add(1, "Zone Alarm").Add(2, "Zone Alarm")},
            {EventCodes.WaterflowAlarm, new Event(0, "LED Socket 10 Short").Add(1, "Waterflow Alarm").Add(2, "Waterflow Alarm")},
            {EventCodes.ManualPullStationAlarm, new Event(0, "LED Socket 11 Short").Add(1, "Man. Pull Alarm").Add(2, "Manual Pull Alarm")},
            {EventCodes.NetworkModuleAdded, new Event(0, "LED Socket 01 OK").Add(1, "NWM Added").Add(2, "Network Module Added")},
            {EventCodes.NetworkModuleCommFail, new Event(0, "LED Socket 02 OK").Add(1, "NWM Comm Fail").Add(2, "Network Module Comm Fail")},
            {EventCodes.NetworkModuleCommOK, new Event(0, "LED Socket 03 OK").Add(1, "NWM Comm OK").Add(2, "Network Module Comm OK")},
            {EventCodes.External24VOverload, new Event(0, "LED Socket 04 OK").Add(1, "Ext 24V Short").Add(2, "External 24V Overload")},
            {EventCodes.External24VOK, new Event(0, "LED Socket 05 OK").Add(1, "Ext 24V OK").Add(2, "External 24V OK")},
            {EventCodes.LCHardwareFailure, new Event(0, "LED Socket 06 OK").Add(1, "LC Hdwr Failure").Add(2, "LC Hardware Failure")},
            {EventCodes.LCHardwareOK, new Event(0, "LED Socket 07 OK").Add(1, "LC Hdwr OK").Add(2, "LC Hardware OK")},
            {EventCodes.StatusLampFail, new Event(0, "LED Socket 08 OK").Add(1, "Signal Silence").Add(2, "LDV Status Lamp Fail")},
            {EventCodes.PrinterOffline, new Event(0, "LED Socket 09 OK").Add(1, "Signal Resound").Add(2, "Printer Offline")},
            {EventCodes.PrinterOnline, new Event(0, "LED Socket 10 OK").Add(1, "Event Log Reset").Add(2, "Printer Online")},
            {EventCodes.MCCFlashFailure, new Event(0, "LED Socket 11 OK").Add(1, "Factry Test Cfg").Add(2, "MCC Flash Fail")},
            {EventCodes.MCCFlashOK, new Event(0, "Group Disabled").Add(1, "RESERVED 108").Add(2, "MCC Flash OK")},
            {EventCodes.ReleaseCircuitDisconnected, new Event(0, "Battery Charge Fail").Add(1, "RESERVED 109").Add(2, "Release Circuit Disconnect", EventClasses.Releasing)},
            {EventCodes.ReleaseCircuitConnect, new Event(0, "Battery Charge OK").Add(1, "RESERVED 110").Add(2, "Release Circuit Connect", EventClasses.Releasing)},
            {EventCodes.SupervisoryTripReleasing, new Event(0, "Supv. Point Tripped").Add(1, "RESERVED 111").Add(2, "Release Circuit Fault")},
            {EventCodes.SupervisoryResetReleasing, new Event(0, "Supv. Point Reset").Add(1, "RESERVED 112").Add(2, "Release Circuit OK")},
            {EventCodes.MccRcsOKReleasing, new Event(0, "MCC RC(s) OK").Add(1, "RESERVED 113").Add(2, "Release Valve Open", EventClasses.ReleaseValve)},
            {EventCodes.ZoneAlarmReleasing, new Event(0, "Zone Alarm").Add(1, "RESERVED 114").Add(2, "Release Valve Close", EventClasses.ReleaseValve)},
            {EventCodes.WaterflowAlarmReleasing, new Event(0, "Waterflow Alarm").Add(1, "RESERVED 115").Add(2, "Release Detector", EventClasses.ReleaseValve)},
            {EventCodes.ManualPullStationAlarmReleasing, new Event(0, "Manual Pull Alarm").Add(1, "RESERVED 116").Add(2, "Release Pressure Switch", EventClasses.Releasing)},
            {EventCodes.DelayedReleaseActivated, new Event(0, "RESERVED 117").Add(1, "RESERVED 117").Add(2, "Release Delayed Switch", EventClasses.Releasing)},
            {EventCodes.InstantReleaseActivated, new Event(0, "RESERVED 118").Add(1, "RESERVED 118").Add(2, "Release Instant Switch", EventClasses.Releasing)},
            {EventCodes.AbortActivated, new Event(0, "RESERVED 119").Add(1, "RESERVED 119").Add(2, "Release Abort Switch On", EventClasses.Releasing)},
            {EventCodes.AbortCanceled, new Event(0, "RESERVED 120").Add(1, "RESERVED 120").Add(2, "Release Abort Switch Off", EventClasses.Releasing)},
            {EventCodes.HaltActivated, new Event(0, "RESERVED 121").Add(1, "RESERVED 121").Add(2, "Release Halt Sw On", EventClasses.Releasing)},
            {EventCodes.HaltCanceled, new Event(0, "RESERVED 122").Add(1, "RESERVED 122").Add(2, "Release Halt Sw Off", EventClasses.Releasing)},
            {EventCodes.UNASSIGNED1, new Event(ALL, " UNASSIGNED")},
            {EventCodes.UNASSIGNED2, new Event(ALL, " UNASSIGNED")},
            {EventCodes.NWCFault, new Event(ALL, " UNASSIGNED").Add(1, " UNASSIGNED").Add(2, "Network Configuration Fault")},
            {EventCodes.PointNeedsServiced, new Event(ALL, " UNASSIGNED").Add(1, " UNASSIGNED").Add(2, "Point Needs Servicing")},
            {EventCodes.MultipleProtocolErr, new Event(ALL, " UNASSIGNED").Add(1, " UNASSIGNED").Add(2, "Multiple Protocols at Address")},
            {EventCodes.AckKeyPressed, new Event(ALL, "ACK Key Pressed").Add(2, "Comm Card Added")},
            {EventCodes.SignalSilenceKeyPressed, new Event(ALL, "Signal Silence").Add(2, "Comm Card Fail")},
            {EventCodes.ResoundPressed, new Event(ALL, "Signal Resound").Add(2, "Comm Card OK")},
            {EventCodes.EventLogReset, new Event(ALL, "Event Log Reset").Add(2, "ACK Key Pressed")},
            {EventCodes.FactoryTest, new Event(ALL, "Factory Test").Add(2, "Signal Silence")},
            {EventCodes.DeferredACFailureSentLegacy, new Event(ALL, "Deferred AC Fail Sent").Add(2, "Signal Resound")},
            {EventCodes.SmokeControl7dayTestStartedLegacy, new Event(ALL, "Smoke Control 7 Day Test Start").Add(2, "Event Log Reset")},
            {EventCodes.SmokeControl7dayTestCompletedLegacy, new Event(ALL, "Smoke Control 7 Day Test End").Add(2, "Factory Test")},
            {EventCodes.DeferredACFailureSent, new Event(2, "Deferred AC Fail Sent")},
            {EventCodes.SmokeControl7dayTestStarted, new Event(2, "Smoke Control 7 Day Test Start")},
            {EventCodes.SmokeControl7dayTestCompleted, new Event(2, "Smoke Control 7 Day Test End")},
        };

        /// <summary>
        /// Firmware strictly newer than 6.0.5 counts as version 2, while 6.0.5 and older count as
        /// 1. So 6.1.0 gives 2, 6.0.4 gives 1, and this method never returns 0.
        /// </summary>
        static int GetVersion(FirmwareInfo fi)
        {
            if (fi.Version > new Version("6.0.5"))
            {
                return 2;
            }
            else
            {
                return 1;
            }
        }

        public static string GetText(EventCodes code, FirmwareInfo fi)
        {
            // The firmware is reduced to 1 or 2 here, so the version-0 mapping in the overload
            // below does not come into play.
            return GetText(code, GetVersion(fi));
        }

        /// <summary>
        /// Version 0 is looked up as 2, so SupervisoryTrip with version 0 gives "Supervisory Trip"
        /// rather than its key-0 text. Any other version, including 3, is passed through unchanged
        /// and may fall back to ALL or be unknown.
        /// </summary>
        public static string GetText(EventCodes code, int version)
        {
            if (version == 0)
            {
                version = 2;
            }

            string eventInfo = null;
            
            if (!EventInfoTable.ContainsKey(code))
            {
                // For a code missing from the table, the message names the code. Enum formatting
                // prints the member name, or the number for a value with no name.
                return string.Format("Unknown event code ({0})", code);
            }
            
            eventInfo = EventInfoTable[code].GetText(version);
            if (eventInfo == null)
            {
                // Reached when the code exists but has neither this version nor ALL.
                // DeferredACFailureSent, which only has version 2, asked for version 1 gives
                // "Unknown event code (DeferredACFailureSentv1)".
                return string.Format("Unknown event code ({0}v{1})", code, version);
            }

            return eventInfo;
        }

        public static EventClasses GetEventClass(EventCodes code, int version)
        {
            if (version == 0)
            {
                // Same version-0 rule as GetText, so both methods pick the same entry for a given
                // code and version.
                version = 2;
            }
            if (EventInfoTable.ContainsKey(code))
            {
                // ReleaseCircuitDisconnected gives Releasing for version 2 and Native for version
                // 1, because only its version-2 entry was added with a class.
                return EventInfoTable[code].GetEventClass(version);
            }
            // An unknown code gives Native, the same result as a known code without a class, so
            // callers cannot tell the two apart from this value.
            return EventClasses.Native;
        }
    }
}
