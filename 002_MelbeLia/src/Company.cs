using System;
using System.Collections.Generic;
using System.Drawing;

namespace MelbeLia
{
    public class Company
    {
        public const Companies CompanyType = Companies.DRANEREL;
       
        private const string _icon = "Resources.dranerel.calverex.ico";

        public const string ReportBugEmail = "techservices@firepanels.example";

        private const string _backgroundImage = "Resources.dranerel.hsibackground.jpg";

        private const string _splashBackgroundImage = "Resources.dranerel.splash.png";

        public const string LegalName = "Talsalix Signal Inc.";
        public const string FullName = "Talsalix Signal";
        public const string ShortName = "Talsalix";
        public const string Abbreviation = "dranerel";
        public const string SalesEmail = "sales@firepanels.example";
        public const string TechEmail = "techservices@firepanels.example";
        public const string StreetAddress = "100 Example Street";
        public const string CityStateZip = "Springfield, ST 00000";
        public const string Phone = "(555) 010-0100";
        public const string TollFree = "(800) 555-0199";
        public const string Fax = "(555) 010-0101";
        public const string WebURL = "www.firepanels.example";

       
        /// <summary>
        /// Returns a new array on each call, so a caller that changes it does not affect later
        /// callers.
        /// </summary>
        public static string[] PanelTypes
        {
            get
            {
                    return new string[] { "T2000", "T8000" };
            }
        }

        public static string AssemblyName
        {
            get
            {
                // GetEntryAssembly is the startup executable, which can differ from the assembly
                // holding Company, so these values describe the running application.
                return System.Reflection.Assembly.GetEntryAssembly().GetName().Name;
            }
        }

        public static string Copyright
        {
            get
            {
                // GetAttribute returns null when the attribute is not declared, so the entry
                // assembly must carry it or this read throws NullReferenceException; Title and
                // ProductName work the same way.
                System.Reflection.AssemblyCopyrightAttribute copyrightAttribute = GetAttribute<System.Reflection.AssemblyCopyrightAttribute>();
                return copyrightAttribute.Copyright;
            }
        }

        public static string Title
        {
            get
            {
                System.Reflection.AssemblyTitleAttribute titleAttribute = GetAttribute<System.Reflection.AssemblyTitleAttribute>();
                return titleAttribute.Title;
            }
        }

        public static string ProductName
        {
            get
            {
                System.Reflection.AssemblyProductAttribute productNameAttribute = GetAttribute<System.Reflection.AssemblyProductAttribute>();
                return productNameAttribute.Product;
            }
        }

        /// <summary>
        /// Uses "as", so a missing attribute comes back as null instead of causing a cast
        /// exception.
        /// </summary>
        private static T GetAttribute<T>() where T : class
        {
            System.Reflection.Assembly assy = System.Reflection.Assembly.GetEntryAssembly();
            Attribute attr = Attribute.GetCustomAttribute(assy, typeof(T));
            return attr as T;
        }

        public static string VersionString
        {
            get
            {
                Version version = System.Reflection.Assembly.GetEntryAssembly().GetName().Version;
                return string.Format("{0}.{1}.{2}.{3}", version.Major, version.Minor, version.Build, version.Revision);
            }
        }

        /// <summary>
        /// Each read creates a new Icon from the embedded resource; the image properties below
        /// likewise create a new Image on every read.
        /// </summary>
        public static System.Drawing.Icon Icon
        {
            get
            {
                return GetEmbeddedIcon(_icon);
            }
        }

        public static System.Drawing.Image BackgroundImage
        {
            get
            {
                return GetEmbeddedImage(_backgroundImage);
            }
        }

        /// <summary>
        /// Hands back the raw stream; the caller reads and disposes it.
        /// </summary>
        public static System.IO.Stream AboutRTF
        {
            get
            {
                return GetEmbeddedResource("About.rtf");
            }
        }

        public static System.Drawing.Image SplashBackgroundImage
        {
            get
            {
                return GetEmbeddedImage(_splashBackgroundImage);
            }
        }
        public static System.IO.Stream GetEmbeddedResource(string strName)
        {
            System.Reflection.Assembly appAssembly = System.Reflection.Assembly.GetAssembly(typeof(Company));
            // The resource prefix is the first namespace part of "MelbeLia.Company", so
            // "About.rtf" resolves to "MelbeLia.About.rtf". A missing resource yields a null
            // stream.
            string rootNamespace = (new Company().GetType()).ToString().Split(new char[] { '.' })[0];
            string strResource = rootNamespace + "." + strName;
            return appAssembly.GetManifestResourceStream(strResource);
        }

        /// <summary>
        /// Spaces in the namespace become underscores before the name is appended, e.g. namespace
        /// "My App" and "logo.png" give "My_App.logo.png".
        /// </summary>
        private static System.IO.Stream GetEmbeddedResource(System.Reflection.Assembly assy, string ns, string strName)
        {
            ns = ns.Replace(" ", "_");
            string strResource = ns + "." + strName;
            return assy.GetManifestResourceStream(strResource);
        }

        public static string GetResourcePath(string path)
        {
            string newPath = path;
            //if the path doesn't exist, drop the company folder in front of Resources
            if (!System.IO.Directory.Exists(path) & !System.IO.File.Exists(path))
            {

                // When neither a directory nor a file exists at path, the company segment in front
                // of Resources is removed, e.g. "C:\App\dranerel\Resources\x.jpg" becomes
                // "C:\App\Resources\x.jpg".
                newPath = path.Replace(@"\dranerel\Resources", @"\Resources");
                newPath = path.Replace(@"\dranerel\Resources", @"\Resources");
            }
            // If the resulting path is also missing, the user sees a message box, but the path is
            // still returned, so callers must handle a missing file themselves.
            if (!System.IO.Directory.Exists(newPath) & !System.IO.File.Exists(newPath))
            {
                System.Windows.Forms.MessageBox.Show("The resource could not be found at " + Environment.NewLine + newPath);
            }
            return newPath;
        }

        /// <summary>
        /// Lists the manifest resource names of assy; these are the exact strings that
        /// GetEmbeddedResource must produce.
        /// </summary>
        public static Array GetListOfEmbeddedResources(System.Reflection.Assembly assy)
        {
            return assy.GetManifestResourceNames();
        }

        /// <summary>
        /// The stream comes from the public GetEmbeddedResource, so strName is relative to the
        /// namespace prefix. An ArgumentException, including ArgumentNullException, which derives
        /// from it, is rethrown with the resource name and the original as the inner exception.
        /// </summary>
        public static System.Drawing.Icon GetEmbeddedIcon(string strName)
        {
            System.Drawing.Icon icon = null;

            try
            {
                icon = new System.Drawing.Icon(GetEmbeddedResource(strName));
            }
            catch (ArgumentException ex)
            {
                throw new ArgumentException("Could not find icon '" + strName + "'", ex);
            }
            return icon;
        }

        /// <summary>
        /// Uses the same name resolution and exception wrapping as GetEmbeddedIcon, so
        /// _backgroundImage is looked up with the namespace prefix in front of its path.
        /// </summary>
        public static System.Drawing.Image GetEmbeddedImage(string strName)
        {
            System.Drawing.Image img = null;

            try
            {
                System.IO.Stream imgStream = GetEmbeddedResource(strName);
                System.IO.StreamReader reader = new System.IO.StreamReader(imgStream);
                img = System.Drawing.Image.FromStream(imgStream);
            }
            catch (ArgumentException ex)
            {
                throw new ArgumentException("Could not find image " + strName, ex);
            }
            return img;
        }

        /// <summary>
        /// Fill in info into the forms.  
        /// </summary>
        public static void FillInCompanyInfo(System.Windows.Forms.Control ctl)
        {
            // Keys are the placeholder text without angle brackets, and "TechEmail" is filled from
            // ReportBugEmail. Every assembly attribute is read here before the control type is
            // checked, so a missing attribute throws even when ctl is not a RichTextBox.
            Dictionary<string, string> dict = new Dictionary<string, string>();

            dict.Add("ApplicationTitle", Company.Title);
            dict.Add("ProductName", Company.ProductName);
            dict.Add("CompanyFullName", Company.FullName);
            dict.Add("CompanyShortName", Company.ShortName);
            dict.Add("Phone", Company.Phone);
            dict.Add("TollFree", Company.TollFree);
            dict.Add("Fax", Company.Fax);
            dict.Add("SalesEmail", Company.SalesEmail);
            dict.Add("TechEmail", Company.ReportBugEmail);
            dict.Add("WebURL", Company.WebURL);
            dict.Add("Copyright", Company.Copyright);
            dict.Add("StreetAddress", Company.StreetAddress);
            dict.Add("CityStateZip", Company.CityStateZip);
            dict.Add("Version", Company.VersionString);

            // Any other kind of control is left unchanged.
            System.Windows.Forms.RichTextBox rtf = ctl as System.Windows.Forms.RichTextBox;
            if (rtf == null)
                return;

            foreach (string strKey in dict.Keys)
            {
                string strSearchString = "<" + strKey + ">";
                // Only the first "<Key>" match is selected, so only one occurrence of each
                // placeholder is replaced. Mono's Find does not select the match itself.
                int found = rtf.Find(strSearchString);
                if (found >= 0)
                {
                    rtf.Select(found, strSearchString.Length);
                    if (strKey.Contains("Email"))
                    {
                        //This is a hack to work around a problem with the RTF control need s the mailto: richTextBox1.DetectUrls doesn't 
                        //automatically tag emails as hyperlinks so the user can mailto.                     
                        string strConvert = rtf.SelectedRtf.Replace(strSearchString, dict[strKey]);
                        // Also swaps the bare key name, which covers selected RTF in which the key
                        // text does not appear in the exact "<Key>" form.
                        strConvert = strConvert.Replace(strKey, dict[strKey]);
                        rtf.SelectedRtf = strConvert;
                    }
                    else
                    {
                        // Replacing SelectedText puts the value in as plain text with the
                        // formatting found at the selection.
                        rtf.SelectedText = dict[strKey];
                    }
                }
            }

        }
    }
}
