/*
 * Records where a plug-in type lives and loads it on demand. A folder containing
 * "<LOCATOR_PLUGIN_FOLDER>" is expanded to the common program files folder plus
 * ZALLETIA\Locator4\PlugIns\ and this assembly's version, for example
 * "<LOCATOR_PLUGIN_FOLDER>\Sub" becoming that path followed by \Sub.
 */
using System;
using System.Reflection;
using System.IO;

namespace ZALLETIA.LocatorHub.Client
{
    internal class TypeLoadDefinition
    {
        private string _AssemblyName = "", _AssemblyFolder = "", _TypeName = "";

        public TypeLoadDefinition(string inAssemblyFolder, string inAssemblyFileName, string inTypeName)
        {
            _AssemblyFolder = inAssemblyFolder.Replace("<LOCATOR_PLUGIN_FOLDER>", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()));
            _AssemblyName = inAssemblyFileName;
            _TypeName = inTypeName;
        }

        /// <summary>
        /// Gets the assembly file name including the file extension.
        /// </summary>
        public string AssemblyFileName
        {
            get
            {
                return _AssemblyName;
            }
        }

        /// <summary>
        /// Gets the parent directory of the query assembly.
        /// </summary>
        public string AssemblyFolder
        {
            get
            {
                return _AssemblyFolder;
            }
        }

        /// <summary>
        /// Gets the fully qualified type name of the type to load.
        /// </summary>
        public string TypeName
        {
            get
            {
                return _TypeName;
            }
        }

        /// <summary>
        /// Loads the assembly from folder plus file name on each call, finds the type ignoring case
        /// and throwing if it is absent, then uses the parameterless constructor when args is null,
        /// or else the constructor that matches the arguments.
        /// </summary>
        public object InstantiateType(object[] inConstructorArgs)
        {
            Assembly asm = Assembly.LoadFrom(Path.Combine(_AssemblyFolder, _AssemblyName));
            Type t = asm.GetType(_TypeName, true, true);
            if (inConstructorArgs == null)
            {
                return Activator.CreateInstance(t);
            }
            else
            {
                return Activator.CreateInstance(t, inConstructorArgs);
            }
        }

        internal Type BoundType
        {
            get
            {
                // Reloads through Assembly.LoadFrom on every access rather than caching the type.
                Assembly asm = Assembly.LoadFrom(Path.Combine(_AssemblyFolder, _AssemblyName));
                return asm.GetType(_TypeName, true, true);
            }
        }

    }
}
