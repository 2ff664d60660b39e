// Stand-in (stubs/): the local gazetteer driver's DriverPublisher (008). DriverDiscovery finds it in
// <CommonProgramFiles>\ZALLETIA\GAZOPS2\Drivers\LocalGazetteer\ once Deploy has put the driver there,
// and InstantiateDriver hands GazopsClient (007) a LocalGazetteerEngine.
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;
using ZALLETIA.GazOps.Framework.Discovery;
using ZALLETIA.GazOps.Framework.GazopsCore;

namespace GazOpsStubs
{
    public class LocalGazetteerPublisher : DriverPublisher
    {
        XmlDocument mConfig;

        public LocalGazetteerPublisher()
        {
            mConfig = new XmlDocument();
            mConfig.LoadXml("<CONFIG><PROPERTY_GROUP name=\"DATA\"><PROPERTY name=\"DATA_FILE\"></PROPERTY></PROPERTY_GROUP></CONFIG>");
        }

        public override GazopsClient InstantiateDriver(XmlDocument driverConfig, CacheEngine oCacheEngine)
        {
            return new GazopsClient(new LocalGazetteerEngine(driverConfig), oCacheEngine);
        }

        public override Type DriverType { get { return typeof(LocalGazetteerEngine); } }
        public override string DriverName { get { return "ZX Local Gazetteer"; } }
        public override string Description { get { return "Made-up addresses, streets and places of Ormbury and Kelsford (stand-in driver)"; } }

        [Browsable(false)]
        public override XmlDocument XMLConfiguration
        {
            get { return mConfig; }
            set { mConfig = value; }
        }

        [Browsable(false)]
        public override string ConfigurationValidate
        {
            get { return File.Exists(DataFile) ? "" : "Data file not found: " + DataFile; }
        }

        [Category("Data"), Description("The gazetteer data set (XML); blank for LocalGazetteer.xml beside the driver.")]
        public string DataFile
        {
            get
            {
                string file = SafeGetPropertyValue("DATA", "DATA_FILE", mConfig, "");
                return file == "" ? LocalGazetteerEngine.DefaultDataFile : file;
            }
            set { mConfig.SelectSingleNode("//PROPERTY_GROUP[@name='DATA']/PROPERTY[@name='DATA_FILE']").InnerText = value; }
        }

        /// <summary>
        /// Copies the driver and its data set to where DriverDiscovery looks:
        /// &lt;CommonProgramFiles&gt;\ZALLETIA\GAZOPS2\Drivers\LocalGazetteer. On Mono CommonProgramFiles is
        /// "", so that is relative to the current directory; and Mono 6.8 lists folders by a name with
        /// backslashes but, under MONO_IOMAP=all, opens files through slashes. So there the files go in
        /// ZALLETIA/GAZOPS2/Drivers/LocalGazetteer and "ZALLETIA\GAZOPS2\Drivers" links to that folder.
        /// Returns the folder.
        /// </summary>
        public static string Deploy()
        {
            string drivers = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "ZALLETIA\\GAZOPS2\\Drivers");
            string folder = Path.Combine(drivers.Replace('\\', Path.DirectorySeparatorChar), "LocalGazetteer");
            lock (typeof(LocalGazetteerPublisher))
            {
                Directory.CreateDirectory(folder);
                if (Path.DirectorySeparatorChar != '\\' && !Directory.Exists(drivers) && symlink("ZALLETIA/GAZOPS2/Drivers", drivers) != 0)
                    throw new IOException("Cannot link " + drivers);
                foreach (string file in new[] { typeof(LocalGazetteerPublisher).Assembly.Location, LocalGazetteerEngine.DefaultDataFile })
                {
                    string target = Path.Combine(folder, Path.GetFileName(file));
                    if (File.Exists(target) && File.GetLastWriteTimeUtc(target) == File.GetLastWriteTimeUtc(file)) continue;
                    File.Copy(file, target, true);
                    File.SetLastWriteTimeUtc(target, File.GetLastWriteTimeUtc(file));
                }
            }
            return Path.GetFullPath(folder);
        }

        [DllImport("libc", SetLastError = true)]
        static extern int symlink(string target, string link);
    }
}
