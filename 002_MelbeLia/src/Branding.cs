/*
 * Maps panel models and device protocols to display names and back, and holds fixed capability and
 * hardware text for each panel model. PanelPropertiesTable is built by the static constructor,
 * while the three name tables are built lazily by Initialize, which is reached through Guard at
 * the top of every name lookup. Each table keeps one name per item, so forward and reverse lookups
 * read the same column. GetPanelFacts needs neither table and builds its text from literals.
 */
using System;
using System.Collections.Generic;

namespace MelbeLia
{
    public struct PanelProperties
    {
        public string Name;
        public int Limit_LC_Loops;
        public int Limit_PDM;
        public bool HasNetworking;
        public bool HasReleasing;
        public bool HasSmokeControl;
        public bool HasApollo;
        public int LDVs;
        public bool CanImportLegacy;

        /// <summary>
        /// Only the name and the two limits vary: every feature flag is true, LDVs is 4 and legacy
        /// import is on, so a model that differs must change fields afterwards. E.g. ("Two Loops
        /// Panel", 2, 8) gives 2 loops and a PDM limit of 8.
        /// </summary>
        public PanelProperties(string name, int LC, int PDM)
        {
            Name = name;
            Limit_LC_Loops = LC;
            Limit_PDM = PDM;

            HasNetworking = true;
            HasReleasing = true;
            HasSmokeControl = true;
            HasApollo = true;
            LDVs = 4;
            CanImportLegacy = true;
        }
    }

    class BrandedItemCollection<T> : Dictionary<T, string>
    {
        /// <summary>
        /// Only the second of the three names is stored. A duplicate item throws, as Dictionary.Add
        /// does.
        /// </summary>
        public void Add(T item, string brand1, string brand2, string brand3)
        {
            base.Add(item, brand2);
        }

        /// <summary>
        /// Scans every entry using ordinal, case-sensitive equality. If several items share the
        /// name, the last one enumerated wins; with no match the result is default(T), the zero
        /// value for an enum. E.g. in the protocol table only Protocol1 is stored with the empty
        /// string, so "" gives Protocol1.
        /// </summary>
        public T GetBrandedItem(string name)
        {
            T result;
            result = default(T);
            foreach (T value in base.Keys)
            {
                if (base[value] == name)
                    result = value;
            }
            return result;
        }

    }

    public class Branding
    {
        public const string BrandName = "FireSpy Tracker";

        public const bool CanImport = true;
        /// <summary>
        /// Holds only the models added in the static constructor; indexing it with any other model
        /// throws KeyNotFoundException.
        /// </summary>
        public static Dictionary<PanelModel, PanelProperties> PanelPropertiesTable;

        private static bool _initialized = false;
        private static BrandedItemCollection<PanelModel> _panels = null;
        private static BrandedItemCollection<Protocol> _protocols = null;
        private static BrandedItemCollection<Protocol> _shortProtocols = null;

        /// <summary>
        /// Runs before the first use of Branding, so PanelPropertiesTable needs no Guard. The field
        /// is assigned only once the dictionary is complete.
        /// </summary>
        static Branding()
        {
            Dictionary<PanelModel, PanelProperties> props = new Dictionary<PanelModel, PanelProperties>();
            props.Add(PanelModel.OneLoopPanel, new PanelProperties("Single Loop Panel", 1, 9));
            props.Add(PanelModel.TwoLoopPanel, new PanelProperties("Two Loops Panel", 2, 8));
            props.Add(PanelModel.ModularPanel, new PanelProperties("Multi-Loops Panel", 8, 16));            PanelPropertiesTable = props;
        }

        /// <summary>
        /// The first call builds the tables. Later calls return at once because Initialize sets
        /// _initialized only after all three tables are filled.
        /// </summary>
        static void Guard()
        {
            if (!_initialized)
                Initialize();
        }

        /// <summary>
        /// Because only the second column is kept, Protocol.Apollo is stored as BrandNames.ISpy and
        /// BrandNames.ISpyShort. Both protocol tables hold the same five keys, so any protocol with
        /// a long name also has a short one.
        /// </summary>
        static void Initialize()
        {
            _protocols = new BrandedItemCollection<Protocol>();
            _protocols.Add(Protocol.Unknown, BrandNames.Unknown, BrandNames.Unknown, BrandNames.Unknown);
            _protocols.Add(Protocol.SystemSensor, BrandNames.SystemSensor, BrandNames.SystemSensor, BrandNames.SystemSensor);
            _protocols.Add(Protocol.Apollo, BrandNames.Apollo, BrandNames.ISpy, "");
            _protocols.Add(Protocol.Protocol1, BrandNames.Evax1, "", "");
            _protocols.Add(Protocol.Protocol2, BrandNames.Evax2, BrandNames.TSpy, BrandNames.TSpy);

            _shortProtocols = new BrandedItemCollection<Protocol>();
            _shortProtocols.Add(Protocol.Unknown, BrandNames.UnknownShort, BrandNames.UnknownShort, BrandNames.UnknownShort);
            _shortProtocols.Add(Protocol.SystemSensor, BrandNames.SystemSensorShort, BrandNames.SystemSensorShort, BrandNames.SystemSensorShort);
            _shortProtocols.Add(Protocol.Apollo, BrandNames.ApolloShort, BrandNames.ISpyShort, "");
            _shortProtocols.Add(Protocol.Protocol1, BrandNames.Evax1Short, "", "");
            _shortProtocols.Add(Protocol.Protocol2, BrandNames.Evax2Short, BrandNames.TSpyShort, BrandNames.TSpyShort);

            _panels = new BrandedItemCollection<PanelModel>();
            _panels.Add(PanelModel.ModularPanel, BrandNames.Fire1, BrandNames.T8000, "");
            _panels.Add(PanelModel.OneLoopPanel, BrandNames.Fire3, BrandNames.T1000, BrandNames.Defender);
            _panels.Add(PanelModel.TwoLoopPanel, BrandNames.Fire2, BrandNames.T2000, "");

            _initialized = true;
        }

        /// <summary>
        /// An unknown name yields the enum's zero value rather than an error; BrandNames.T2000
        /// gives TwoLoopPanel.
        /// </summary>
        public static PanelModel GetPanelModel(string name)
        {
            Guard();
            return _panels.GetBrandedItem(name);
        }

        /// <summary>
        /// Unlike GetProtocolName, this checks the key first and returns String.Empty for an
        /// unlisted model; ModularPanel gives BrandNames.T8000.
        /// </summary>
        public static string GetPanelName(PanelModel model)
        {
            Guard();
            if (!_panels.ContainsKey(model))
                return string.Empty;
            return _panels[model];
        }

        /// <summary>
        /// The index is the enum's integer value, so an image list must follow PanelModel order; -1
        /// marks a model with no name entry.
        /// </summary>
        public static int GetPanelIconIndex(PanelModel model)
        {
            Guard();
            if (!_panels.ContainsKey(model))
                return -1;
            return (int)model;
        }

        /// <summary>
        /// Both outputs are lines passed to TableUtility.GetDelimitedList with a newline delimiter.
        /// A model outside the switch gets null in both, so callers must check before displaying
        /// them.
        /// </summary>
        public static void GetPanelFacts(PanelModel Model, out string Mainboard, out string System)
        {
           
            string protocols = "3 different protocols (System Sensor, ISPY/Apollo, TSPY)";

            switch (Model)
            {
                case PanelModel.ModularPanel:
                    Mainboard = TableUtility.GetDelimitedList<string>("\n", new string[]
                    {
                        "4 NAC/Aux power circuits Regulated 24 VDC (rated 3.0A each)",
                        "1 Auxiliary power circuit Regulated 24 VDC (rated 3.0A)",
                        "Optional Digital Alarm Communicator Transmitter (Contact ID or SIA)",
                        "System relay contacts rated 10A @ 30VDC, 10A @ 120VAC (resistive load)",
                        "9 Pin RS232 and USB serial port"
                    });

                    System = TableUtility.GetDelimitedList<string>
                    (
                        "\n"  
                    ,   new string[]
                        {
                            "Up to 2032 Addressable devices on 8 SLCs operating " + protocols,
                            "Up to 15 remote annunciators",
                            "Up to 8A total power"
                        }
                    );
                    break;

                case PanelModel.TwoLoopPanel:
                    Mainboard = TableUtility.GetDelimitedList<string>("\n", new string[]
                    {
                        "2 Addressable SLCs operating " + protocols,
                        "4 NAC/Aux power circuits Regulated 24 VDC (rated 3.0A each)",
                        "1 Auxiliary power circuit Regulated 24 VDC (rated 3.0A)",
                        "Optional Digital Alarm Communicator Transmitter (Contact ID or SIA)",
                        "System relay contacts rated 10A @ 30VDC, 10A @ 120VAC (resistive load)",
                        "9 Pin RS232 and USB serial port"
                    });

                    System = TableUtility.GetDelimitedList<string>("\n", new string[]
                    {
                        "508 Addressable devices",
                        "Up to 7 remote annunciators",
                        "Up to 8A total power"
                    });
                    break;

                case PanelModel.OneLoopPanel:
                    Mainboard = TableUtility.GetDelimitedList<string>("\n", new string[]
                    {
                        "1 Addressable SLC operating " + protocols,
                        "3 NAC/Aux power circuits Regulated 24 VDC (rated 1.8A each)",
                        "1 Auxiliary I/O connection",
                        "Integrated Digital Alarm Communicator Transmitter (Contact ID)",
                        "System relay contacts rated 2.0A @ 30VDC (resistive load)",
                        "USB serial port"
                    });

                    System = TableUtility.GetDelimitedList<string>("\n", new string[]
                    {
                        "254 Addressable devices",
                        "Up to 8 remote annunciators",
                        "Up to 4A total power"
                    });
                    break;

                default:
                    Mainboard = null;
                    System = null;
                    break;
            }
        }

        public static Protocol GetProtocol(string name)
        {
            Guard();
            return _protocols.GetBrandedItem(name);
        }

        /// <summary>
        /// Indexes the table directly, so a protocol absent from it throws KeyNotFoundException;
        /// GetProtocolShortName behaves the same way.
        /// </summary>
        public static string GetProtocolName(Protocol protocol)
        {
            Guard();
            return _protocols[protocol];
        }

        public static string GetProtocolShortName(Protocol protocol)
        {
            Guard();
            return _shortProtocols[protocol];
        }
    }

    /// <summary>
    /// Mutable static fields rather than constants. Initialize copies their current values into the
    /// tables, so changes made after the first lookup are not seen by Branding.
    /// </summary>
    public class BrandNames
    {
        public static string Unknown = "Unknown";
        public static string SystemSensor = "System Sensor";
        public static string Apollo = "Apollo";
        public static string ISpy = "I-Spy/Apollo";
        public static string Evax1 = "Evax-1";
        public static string Evax2 = "Evax-2";
        public static string TSpy = "T-Spy";

        public static string UnknownShort = "UN";
        public static string SystemSensorShort = "SS";
        public static string ApolloShort = "Apollo";
        public static string ISpyShort = "AP";
        public static string Evax1Short = "EV";
        public static string Evax2Short = "EV";
        public static string TSpyShort = "TS";

        public static string Fire1 = "Fire-1";
        public static string Fire2 = "Fire-2";
        public static string Fire3 = "Fire-3";
        public static string T1000 = "T1000";
        public static string T2000 = "T2000";
        public static string T8000 = "T8000";
        public static string Defender = "Defender";
    }
}
