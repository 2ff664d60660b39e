/*
 * Reads a locator id, an optional "trace" flag, an operation and its arguments from the command
 * line, then opens the locator and sends the operation to Run. Run returns the locator's result
 * object, which Main writes to standard output as XML, followed by the trace when one was asked
 * for. An unknown operation, too few arguments or an unknown locator id prints the usage or an
 * error to standard error and returns exit code 1.
 */
using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Serialization;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Examples
{
    /// <summary>
    /// Opens a locator of this program's app.config (LocatorList) through LocatorFactory, runs one
    /// operation on it and prints the result as XML; "trace" before the operation prints its
    /// diagnostic trace too. Relative paths in app.config are taken from this program's folder.
    /// </summary>
    public static class Program
    {
        const string Usage = "LocatorExample <locator id> [trace] <operation> <arguments>\n" +
            "  capabilities\n  match <target> <query> [picked item] [cache id]\n  geocode <target> <query>\n  rectify <target> <query>\n" +
            "  fetchrecord <target> <record id> [LocatorId|LocatorFamilyId|DatasetId|DatasetFamilyId|Custom]\n" +
            "  reversegeocode <target> <x> <y> <radius in metres> [count]\n" +
            "  properties   (the plug-in properties in a PropertyGrid, printed when its window closes)";

        public static int Main(string[] args)
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            // The operation word sits after the flag when the flag is present. For example, "Roads
            // trace geocode ROAD High" gives op 2 and operation "geocode".
            int op = args.Length > 1 && args[1] == "trace" ? 2 : 1;
            // There must be at least one argument at index op, the operation itself.
            if (args.Length <= op)
            {
                Console.Error.WriteLine(Usage);
                return 1;
            }
            // This is set before the locator is opened and run, so the trace covers this run.
            DiagnosticEnvironment.CaptureDiagnosticData = op == 2;
            using (Locator locator = LocatorFactory.OpenLocator(args[0]))
            {
                if (locator == null)
                {
                    Console.Error.WriteLine("No locator " + args[0] + " in LocatorList");
                    return 1;
                }
                // The operation is lower-cased, so "Geocode" also works. Its own arguments start
                // at index op + 1.
                object result = Run(locator, args[op].ToLower(), args, op + 1);
                // Run returns null for an unknown operation or for missing arguments.
                if (result == null)
                {
                    Console.Error.WriteLine(Usage);
                    return 1;
                }
                // The serializer is built from the result's runtime type, so every operation's
                // result type can be written.
                new XmlSerializer(result.GetType()).Serialize(Console.Out, result);
                Console.WriteLine();
                if (op == 2)
                    Console.WriteLine(DiagnosticEnvironment.RetrieveLastRunDiagnosticData(locator));
            }
            return 0;
        }

        static object Run(Locator locator, string operation, string[] args, int a)
        {
            // These two operations take no target, so they are checked before the argument count.
            if (operation == "capabilities")
                return locator.Capabilities();
            if (operation == "properties")
                return ShowProperties(args[0]);
            // Every other operation needs a target at index a.
            if (args.Length <= a)
                return null;
            switch (operation)
            {
                case "match":
                    // Optional arguments that are not given become "" through Arg.
                    return locator.Match(args[a], Arg(args, a + 1, ""), false, Arg(args, a + 2, ""), -1, Arg(args, a + 3, ""));
                case "geocode":
                    return locator.Geocode(args[a], Arg(args, a + 1, ""), false, -1);
                case "rectify":
                    return locator.Rectify(args[a], Arg(args, a + 1, ""), false, -1);
                case "fetchrecord":
                    // The identifier type name is matched case-insensitively and defaults to
                    // LocatorId. A name that is not in the enum makes Enum.Parse throw.
                    return locator.FetchRecord(args[a], Arg(args, a + 1, ""), (RecordIdentifierType)Enum.Parse(typeof(RecordIdentifierType), Arg(args, a + 2, "LocatorId"), true), -1);
                case "reversegeocode":
                    // Target, x, y and radius must all be present, at indexes a through a + 3. The
                    // count defaults to 10.
                    if (args.Length < a + 4)
                        return null;
                    return locator.ReverseGeocode(args[a], new Point(double.Parse(args[a + 1]), double.Parse(args[a + 2])), -1, double.Parse(args[a + 3]), DistanceUnits.Meters, int.Parse(Arg(args, a + 4, "10")), -1);
            }
            return null;
        }

        /// <summary>
        /// Reads the locator's plug-in properties from app.config into the class its LocatorPlugIn
        /// attribute names and shows them in a PropertyGrid; returns them as edited.
        /// </summary>
        static PlugInProperties ShowProperties(string id)
        {
            LocatorConfig config = ((LocatorListConfigurationSection)ConfigurationManager.GetSection("LocatorList")).Locators[id];
            // The true argument makes GetType throw when the type is missing, instead of returning
            // null.
            Type plugIn = Assembly.LoadFrom(Path.Combine(config.AssemblyFolder, config.AssemblyName)).GetType(config.TypeName, true);
            LocatorPlugInAttribute about = (LocatorPlugInAttribute)Attribute.GetCustomAttribute(plugIn, typeof(LocatorPlugInAttribute));
            // The properties object is built from the configured plug-in properties, passed as the
            // constructor argument.
            PlugInProperties properties = (PlugInProperties)Activator.CreateInstance(about.PlugInPropertyInstanceType, config.PlugInSpecificProperties);
            using (Form form = new Form())
            {
                form.Text = config.Name;
                form.StartPosition = FormStartPosition.CenterScreen;
                form.Controls.Add(new PropertyGrid { Dock = DockStyle.Fill, SelectedObject = properties });
                // Application.Run blocks until the window closes. The grid edits the same object
                // that is returned.
                Application.Run(form);
            }
            return properties;
        }

        static string Arg(string[] args, int i, string otherwise)
        {
            return i < args.Length ? args[i] : otherwise;
        }
    }
}
