/*
 * Creates the data-access provider by reflection. It reads the assembly name from the
 * "CMSDataConnectionAssembly" app setting, falling back to a built-in default when the setting is
 * blank. It then loads that assembly and instantiates its "<assembly>.DataConnection" class as an
 * IDataConnection. Each call returns a new instance.
 */
using System;
using System.Configuration;
using System.Reflection;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.LicenseProvider;
using Microsoft.VisualBasic;

namespace Kentico.CMS.DataEngine {
    public class DataConnectionFactory {
        public static IDataConnection GetNewConnection() {
            string assemblyName = null;
            Assembly assemblyObject = null;
            string entryClassName = null;
            IDataConnection retValue = null;
            assemblyName = ConfigurationManager.AppSettings["CMSDataConnectionAssembly"];
            // Appending "" turns a missing (null) setting into an empty string, so missing and
            // whitespace-only values both select the default.
            if (Strings.Trim(assemblyName + "") + "" == "") {
                assemblyName = "Kentico.CMS.DataProviderSQL";
            }
            assemblyObject = Assembly.Load(assemblyName);
            if (assemblyObject == null) {
                throw new ApplicationException("The following assembly couldn't be loaded: " + assemblyName);
            }
            entryClassName = assemblyName + ".DataConnection";
            // CreateInstance returns null when the type is not found, and the cast throws if the
            // type does not implement IDataConnection.
            retValue = (IDataConnection)assemblyObject.CreateInstance(entryClassName);
            if (retValue == null) {
                throw new ApplicationException("The class " + entryClassName + " couldn't be loaded.");
            }
            return retValue;
        }
    }
}
