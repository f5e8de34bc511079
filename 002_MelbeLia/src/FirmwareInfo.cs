using System;
using System.Text;

namespace MelbeLia
{
    /// <summary>
    /// Describes a version of the firmware.
    /// </summary>
    public struct FirmwareInfo : IComparable
    {
        /// <summary>
        /// Represents an empty/undefined firmware.
        /// </summary>
        public static readonly FirmwareInfo Empty;

        /// <summary>
        /// Gets the firmware file version.
        /// </summary>
        public Version Version { get; private set; }

        /// <summary>
        /// Gets the 'Manufacturer' of the panel ( 1:Zalbetor, 2:DRANEREL, 3:Fennovel, 4:QUATAVEL ).
        /// </summary>
        public int Company { get; private set; }

        /// <summary>
        /// Gets the 'Platform' of the panel ( 3:R2, 4:1-Loop ).
        /// </summary>
        public int Platform { get; private set; }

        /// <summary>
        /// Gets the 'Model' of the panel.
        /// </summary>
        public PanelModel Model { get; private set; }

        /// <summary>
        /// Instanciates a new firmware info object.
        /// </summary>
        /// <param name="model">Panel model (1-Loop/2-Loop/Modular).</param>
        /// <param name="version">Version parameter delimited by periods (i.e. 'R2.13.31' would be '13.31').</param>
        /// <param name="company">Panel manufacturer.</param>
        public FirmwareInfo(PanelModel model, string version, Companies company)
            : this()
        {
            Model = model;
            // The string needs at least major.minor, for example "13.31". A malformed string
            // throws.
            Version = new Version(version);
            // Company first takes the enum's numeric value. The switch then sets Zalbetor, DRANEREL
            // and QUATAVEL to codes 1, 2 and 4, and any other member keeps its own enum number.
            Company = (int)company;
            switch (company)
            {
                case Companies.Zalbetor:  Company = 1; break;
                case Companies.DRANEREL: Company = 2; break;
                case Companies.QUATAVEL:   Company = 4;  break;
            }
            // Only OneLoopPanel gets platform 4. Every other model is given 3, which reads as R2.
            Platform = model == PanelModel.OneLoopPanel ? 4 : 3;
        }

        /// <summary>
        /// Instanciates a new firmware info object.
        /// </summary>
        public FirmwareInfo(byte[] data)
            : this()
        {
            // Bytes 0 to 2 are major, minor and build, so {22, 20, 1} gives 22.20.1. With fewer
            // than 3 bytes, Version stays null. A null array throws.
            if (data.Length >= 3)
            {
                Version = new Version(data[0], data[1], data[2]);
            }

            // Byte 3 is the platform code. Without it, Platform stays 0 and Model keeps its
            // default.
            if (data.Length >= 4)
            {
                Platform = data[3];
                switch(Platform)
                {
                    case 1:
                    case 2:
                        Model = PanelModel.Unknown;
                        break;
                    case 3:

                        // pull the panel type from byte 8 (default Modular)
                        if (data.Length <= 8) Model = PanelModel.Unknown;
                        else if (data[8] == 1) Model = PanelModel.TwoLoopPanel;
                        else Model = PanelModel.ModularPanel;
                        break;
                    case 0x4:
                        Model = PanelModel.OneLoopPanel;
                        break;
                    default:
                        Model = PanelModel.Unknown;
                        break;
                } 
            }
            
            // Byte 4 is the company code. When it is absent, Company stays 0, which
            // GetCompanyString treats as unrecognized.
            if (data.Length >= 5)
            {
                Company = data[4];
            }
        }

        /// <summary>
        /// Pulldown the 'Platform' name from the code.
        /// </summary>
        public string GetPlatformString()
        {
            switch (Platform)
            {
                // Codes 1 and 2 both read as R1. Code 4 gives an empty string, which makes
                // ToString leave out the bracketed platform.
                case 1:
                    return "R1";
                case 2:
                    return "R1";
                case 3:
                    return "R2";
                case 4:
                    return "";
                default:
                    return "Unknown Hardware Revision";
            }
        }

        /// <summary>
        /// Pulldown the 'Company' name from the code.
        /// </summary>
        public string GetCompanyString()
        {
            switch (Company)
            {
                case 1:
                    return "Zalbetor Systems";
                case 2:
                    return "Talsalix Signal";
                case 3:
                    return "Northwind Alarm";
                case 4:
                    return "QUATAVEL";
                default:
                    // Any unlisted code, including 0, shows a modal message box on every call
                    // before returning the fallback text.
                    System.Windows.Forms.MessageBox.Show(string.Format("The brand was not recognized ({0}).\n\nPlease get a screenshot of this message.", Company));
                    return "Unrecognized Brand";
            }
        }

        /// <summary>
        /// Pulldown the string form of 'Model'.
        /// </summary>
        public string GetModelName()
        {
            return Branding.GetPanelName(Model);
        }

        #region Overrides
        /// <summary>
        /// Compares this FirmwareInfo object to another FirmwareInfo object for sorting.
        /// </summary>
        /// <param name="a2">FirmwareInfo to compare to</param>
        /// <returns>0 if the objects are the same; 1 if this object is larger; -1 if this object is smaller.</returns>
        public int CompareTo(object a2)
        {
            // Any other type, or null, throws instead of returning an ordering.
            if (!(a2 is FirmwareInfo))
            {
                throw new ArgumentException("A FirmwareInfo object is required for comparison.");
            }
            FirmwareInfo a = (FirmwareInfo)a2;

            // Ordering uses Version alone; Model, Platform and Company are ignored. A null Version
            // sorts below any non-null one.
            if (this.Version > a.Version) return 1;
            else if (this.Version < a.Version) return -1;
            else return 0;
        }

        /// <summary>
        /// Determines whether the specified Object is equal to the current Object
        /// </summary>
        public override bool Equals(object obj)
        {
            if (!(obj is FirmwareInfo)) return false;
            // Equals matches on Version only, while == compares hash codes that also fold in
            // Platform, Company and Model, so the two can disagree for the same pair.
            return CompareTo(obj) == 0;
        }

        /// <summary>
        /// Gets the object's hash code
        /// </summary>
        public override int GetHashCode()
        {
            // With a null Version, Platform 3 and Company 1, this gives ((0*31+3)*31+1)*31 = 2914,
            // plus Model. Large versions wrap around on overflow in an unchecked build.
            int res = (Version == null) ? 0 : Version.GetHashCode();
            res = res * 31 + Platform;
            res = res * 31 + Company;
            res = res * 31 + (int)Model;
            return res;
        }

        /// <summary>
        /// Comparison operator for FirmwareInfo, uses the hash code to compare.
        /// </summary>
        public static bool operator ==(FirmwareInfo x, FirmwareInfo y)
        {
            // Any two values whose hash codes coincide are treated as equal here.
            return x.GetHashCode() == y.GetHashCode();
        }

        /// <summary>
        /// Non-equal comparison operator for FirmwareInfo, uses the hash code to compare.
        /// </summary>
        public static bool operator !=(FirmwareInfo x, FirmwareInfo y)
        {
            return !(x == y);
        }

        /// <summary>
        /// Turns the FirmwareInfo into a string
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            
            sb.Append(GetModelName());
            string platform = GetPlatformString();
            if (!string.IsNullOrEmpty(platform)) sb.Append(" (" + platform + ")");
            // A null Version, from fewer than 3 bytes, drops the version part entirely.
            if (Version != null) sb.Append(" v" + Version);

            return sb.ToString();
        }

        /// <summary>
        /// Turns the FirmwareInfo into a string with special formatting instructions.
        /// Use "{C}"/"C" for company, "{M}"/"M" for model, "P" for platform, "{V}"/"V" for version.
        /// For example, report numbers only: Console.WriteLine(firmware.ToString("{M} vP, v{V}"));
        /// </summary>
        public string ToString(string formatOptions)
        {
            string platform = GetPlatformString();
            string platformDisplay = platform;
            string str = formatOptions;
            if (!string.IsNullOrEmpty(platform)) platformDisplay = " (" + platform + ")";

            // A one-character format swaps bare letters. Later replacements also act on text
            // inserted by earlier ones. A null format throws here.
            if (formatOptions.Length == 1)
            {
                str = str.Replace("C", GetCompanyString());  // company
                str = str.Replace("M", GetModelName());      // model (ex '1-Loop' or '2-Loop' or 'Modular')
                str = str.Replace("P", platform);
                str = str.Replace("P", platform);       // platform (ex 'R1' or 'R2')
                // A null Version becomes an empty string.
                str = str.Replace("V", Version + "");     // version (ex '22.20')
            }
            else if (formatOptions == "(P)")
            {
                // An exact "(P)" gives " (R2)" with a leading space, or an empty string for
                // platform 4.
                str = platformDisplay;
            }
            else if (formatOptions.Length > 1)
            {
                // strings can also be passed in
                str = str.Replace("{C}", GetCompanyString());
                // In longer strings only braced tokens are replaced, so bare letters such as P in
                // "vP" are left as written, and any unmatched text passes through unchanged.
                str = str.Replace("{M}", GetModelName());
                str = str.Replace("{P}", platform);
                str = str.Replace("{(P)}", platformDisplay);
                str = str.Replace("{V}", Version + "");
                str = str.Replace("{Company}", GetCompanyString());
                str = str.Replace("{Model}", GetModelName());
                str = str.Replace("{Platform}", platform);
                str = str.Replace("{(Platform)}", platformDisplay);
                str = str.Replace("{Version}", Version + "");
            }

            return str;
        }
        #endregion
    }
}
