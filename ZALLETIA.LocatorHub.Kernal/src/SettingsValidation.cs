/*
 * Checks configuration values one at a time and reports each problem as a message ready to show.
 * Every public method returns an empty string when the value is acceptable. Otherwise it returns
 * three lines, "Setting : ...", "Reason : ..." and "To Fix : ...", joined with CRLF, so a caller
 * tests for "" and can display the text as is. Some checks only look at the value, while others
 * touch the file system. Those test whether folders and files exist, and the log file path gets a
 * trial create and delete of the file. The methods keep no state and may be called in any order.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using ZALLETIA.LocatorHub.DataManipulation;

namespace ZALLETIA.LocatorHub.Kernal
{
    public class SettingsValidation
    {
        #region Validation Methods

        /// <summary>
        /// Blank input is rejected before Directory.Exists is called, so whitespace-only names get
        /// the empty-value message rather than the does-not-exist one.
        /// </summary>
        public static string ValidateSourceFolder(string sourceFolder)
        {
            if (string.IsNullOrEmpty(sourceFolder) || sourceFolder.Trim() == "")
            {
                return "Setting : Source Data Folder\r\nReason  : The folder cannot be null or empty.\r\nTo Fix  : Please specify the folder that contains the data files.";
            }

            if (!Directory.Exists(sourceFolder))
            {
                return "Setting : Source Data Folder\r\nReason  : The folder '" + sourceFolder + "' does not exist.\r\nTo Fix  : Please specify the folder that contains the data files.";
            }

            return "";
        }

        /// <summary>
        /// There is no separate blank check. File.Exists returns false for null, empty or malformed
        /// paths, so all of these produce the does-not-exist message, with nothing between the
        /// quotes for null.
        /// </summary>
        public static string ValidateDataEnrichmentFile(string dataEnrichmentFile)
        {
            if (!File.Exists(dataEnrichmentFile))
            {
                return "Setting : Data Enrichment File\r\nReason  : The file '" + dataEnrichmentFile + "' does not exist.\r\nTo Fix  : Please specify the Data Enrichment File.";
            }

            return "";
        }

        /// <summary>
        /// Validate the destination connection string
        /// </summary>
        /// <param name="connectionString">The destination connection string</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateConnectionString(string connectionString)
        {
            // Only checks that something was entered; the connection string is neither parsed nor
            // tried.
            if (string.IsNullOrEmpty(connectionString) || connectionString.Trim() == "")
            {
                return "Setting : Database Connection\r\nReason  : The Database Connection cannot be null or empty.\r\nTo Fix  : Please specify the Database Connection for connecting to the database.";
            }

            return "";
        }

        /// <summary>
        /// Validates the Data Tablespace
        /// </summary>
        /// <param name="dataTablespace">The Data Tablespace</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateDataTablespace(string dataTablespace)
        {
            if (string.IsNullOrEmpty(dataTablespace) || dataTablespace.Trim() == "")
            {
                return "Setting : Data Tablespace/Filegroup\r\nReason  : The Data Tablespace/Filegroup cannot be null or empty.\r\nTo Fix  : Please specify the Data Tablespace/Filegroup.";
            }

            return "";
        }

        /// <summary>
        /// Validates the Index Tablespace
        /// </summary>
        /// <param name="indexTablespace">The Index Tablespace</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateIndexTablespace(string indexTablespace)
        {
            if (string.IsNullOrEmpty(indexTablespace) || indexTablespace.Trim() == "")
            {
                return "Setting : Index Tablespace/Filegroup\r\nReason  : The Index Tablespace/Filegroup cannot be null or empty.\r\nTo Fix  : Please specify the Index Tablespace/Filegroup.";
            }

            return "";
        }

        /// <summary>
        /// Validates the Target Table Name
        /// </summary>
        /// <param name="targetTableName">The Target Table Name</param>
        /// <param name="maximumBaseTableNameLength">The Maximum Length of the Table Name</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateTargetTableName(string targetTableName, int maximumBaseTableNameLength)
        {
            // Checks run in order and the first failure wins: blank, internal spaces, length,
            // leading digit, then characters. Example with a limit of 10: "My Table" fails on the
            // space, "CustomerAddresses" on length, "1Table" on the leading digit and "Table-1" on
            // characters.
            if (string.IsNullOrEmpty(targetTableName) || targetTableName.Trim() == "")
            {
                return "Setting : Destination Table Name\r\nReason  : The Destination Table Name cannot be null or empty.\r\nTo Fix  : Please specify the Destination Table Name.";
            }

            // Trimming first means only spaces inside the name are caught here. Leading or
            // trailing spaces fall through to the character check, and the length below is also
            // measured on the trimmed name.
            if (targetTableName.Trim().LastIndexOf(' ') > -1)
            {
                return "Setting : Destination Table Name\r\nReason  : The Table Name cannot contain space characters.\r\nTo Fix  : Please enter a Table Name without any spaces.";
            }

            if (targetTableName.Trim().Length > maximumBaseTableNameLength)
            {
                return "Setting : Destination Table Name\r\nReason  : The maximum Table Name length is " + maximumBaseTableNameLength.ToString() + " characters\r\nTo Fix  : Please select a shorter Table Name.";
            }

            int colNumber;
            // Tests the first character of the untrimmed name. int.TryParse accepts a single digit
            // but not a lone sign, so only 0 to 9 are caught here.
            if (int.TryParse(targetTableName.Substring(0, 1), out colNumber))
            {
                return "Setting : Destination Table Name\r\nReason  : The Table Name must not begin with a number.\r\nTo Fix  : Please enter a Table Name that does not begin with a number.";
            }

            // (?i) makes the class case-insensitive and the anchors make every character count.
            // The blank case was rejected above, so the * cannot let an empty name through.
            if (!Regex.IsMatch(targetTableName, @"(?i)^[A-Z0-9_]*$"))
            {   // Must match letters, numbers or underscore only
                return "Setting : Destination Table Name\r\nReason  : The Table Name contains invalid characters.\r\nTo Fix  : Please select a Table Name containing only letters, numbers and underscores.";
            }

            return "";
        }

        /// <summary>
        /// Same blank-then-exists sequence as ValidateSourceFolder.
        /// </summary>
        public static string ValidateRejectsFolder(string rejectsFolder)
        {
            if (string.IsNullOrEmpty(rejectsFolder) || rejectsFolder.Trim() == "")
            {
                return "Setting : Rejects folder\r\nReason  : The Rejects folder cannot be null or empty.\r\nTo Fix  : Please specify the Rejects folder.";
            }

            if (!Directory.Exists(rejectsFolder))
            {
                return "Setting : Rejects folder\r\nReason  : The Rejects folder '" + rejectsFolder + "' does not exist.\r\nTo Fix  : Please specify the Rejects folder.";
            }

            return "";
        }

        /// <summary>
        /// Validate the Log File Destination path
        /// </summary>
        /// <param name="logFileDestination">The Log File Destination path</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateLogFileDestination(string logFileDestination)
        {
            // The value is trimmed before the trial write, so surrounding spaces do not cause a
            // failure.
            if (string.IsNullOrEmpty(logFileDestination) || logFileDestination.Trim() == "")
            {
                return "Setting : Log File Path\r\nReason  : The Log File Path cannot be null or empty.\r\nTo Fix  : Please specify the Log File Path.";
            }

            // IsFilePathValid returns its own reason text, which is wrapped into the standard
            // three-line message below.
            string result = IsFilePathValid(logFileDestination.Trim());

            if (result != "")
            {
                return "Setting : Log File Path\r\nReason  : " + result + "\r\nTo Fix  : Please specify the Log File Path.";
            }

            return "";
        }

        /// <summary>
        /// Check the file path is valid by attempting to open the file
        /// </summary>
        /// <param name="filePath">The full file path to check</param>
        /// <returns>An error message or an empty string</returns>
        private static string IsFilePathValid(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                return "FilePath cannot be null or empty.";
            }

            StreamWriter sw;
            string trimmedFilePath = filePath.Trim();
            if (trimmedFilePath.EndsWith("\\"))
            {
                return "FilePath '" + filePath + "' cannot end with '\\'.";
            }

            if (File.Exists(trimmedFilePath))
            {
                return "";
            }
            else
            {
                // Any failure from creating or deleting the file, such as a missing folder, denied
                // access or invalid characters, becomes the returned reason with the exception
                // message appended.
                try
                {
                    sw = File.CreateText(trimmedFilePath);
                    // The writer is closed before the delete, since an open handle would block it.
                    sw.Close();
                    File.Delete(filePath);
                    return "";
                }
                catch (Exception ex)
                {
                    sw = null;
                    return "Unable to open FilePath '" + filePath + "'\r\n" + ex.Message;
                }
            }
        }

        /// <summary>
        /// A null settings object is rejected outright. The SDE connection file only has to exist
        /// when publishing is switched on, so a do-not-publish setting passes whatever its path.
        /// </summary>
        public static string ValidateSDEPublish(SpatialTheme.PublishSettings spatialPublish)
        {
            if (spatialPublish == null)
            {
                return "Setting : Publish Theme\r\nReason  : Publish Theme cannot be null or empty.\r\nTo Fix  : Please provide a valid setting for whether to publish the data to an X/Y Theme Layer.";
            }

            if (spatialPublish.PublishTheme)
            {
                if (!File.Exists(spatialPublish.SdeFilePath))
                {
                    return "Setting : Publish Theme\r\nReason  : Invalid File Path specified for the SDE Spatial Database Connection.\r\nTo Fix  : Please provide a valid file path for the SDE Spatial Database Connection.";
                }
            }

            return "";
        }

        public static string ValidateDatasetName(string datasetName)
        {
            if (string.IsNullOrEmpty(datasetName) || datasetName.Trim() == "")
            {
                return "Setting : Dataset Name\r\nReason  : Dataset Name cannot be null or empty.\r\nTo Fix  : Please provide a valid dataset name.";
            }

            return "";
        }

        /// <summary>
        /// Like ValidateDataEnrichmentFile, a null or empty name simply fails the existence test.
        /// </summary>
        public static string ValidateCSVDataFileExists(string dataFile)
        {
            if (!File.Exists(dataFile))
            {
                return "Setting : CSV File\r\nReason  : The file '" + dataFile + "' does not exist.\r\nTo Fix  : Please specify the CSV Data File.";
            }

            return "";
        }

        public static string ValidateCrossRefFolderExists(string xrefFolder)
        {
            if (string.IsNullOrEmpty(xrefFolder) || xrefFolder.Trim() == "")
            {
                return "Setting : Cross Reference Folder\r\nReason  : The Cross Reference Folder folder cannot be null or empty.\r\nTo Fix  : Please specify the Cross Reference folder.";
            }

            if (!Directory.Exists(xrefFolder))
            {
                return "Setting : Cross Reference Folder\r\nReason  : The Cross Reference Folder folder '" + xrefFolder + "' does not exist.\r\nTo Fix  : Please specify the Cross Reference folder.";
            }

            return "";
        }

        /// <summary>
        /// Validates the Gazetteer Name
        /// </summary>
        /// <param name="gazetteerName">The Gazetteer Name</param>
        /// <returns>An error message or an empty string</returns>
        public static string ValidateGazetteerName(string gazetteerName)
        {
            if (string.IsNullOrEmpty(gazetteerName) || gazetteerName.Trim() == "")
            {
                return "Setting : Editable Gazetteer Name\r\nReason  : The Editable Gazetteer Name cannot be null or empty.\r\nTo Fix  : Please specify an Editable Gazetteer Name.";
            }

            return "";
        }

        /// <summary>
        /// Compares with String.EndsWith using the current culture. A null gazetteerName or
        /// datasetDescriptor throws instead of returning a message.
        /// </summary>
        public static string ValidateGazetteerEndsWith(string gazetteerName, string datasetDescriptor)
        {
            string returnStr = string.Empty;
            if (gazetteerName.EndsWith(datasetDescriptor))
            {
                returnStr = "Setting : Editable Gazetteer Name\r\nReason  : The Gazetteer Name cannot end in " + datasetDescriptor + ".\r\nTo Fix  : Please rename the Gazetteer.";
            }
            return returnStr;
        }

        /// <summary>
        /// The InternalID is optional: null or empty passes. Otherwise the character check runs
        /// before the length check, so "A1" passes, "A-" fails on characters and "ABC" on length.
        /// </summary>
        public static string ValidateInternalID(string internalID)
        {
            if (string.IsNullOrEmpty(internalID))
            {
                return "";
            }


            // Matches when any character, including a space, is outside ASCII letters and digits.
            if (Regex.IsMatch(internalID, @"[^a-zA-Z0-9]"))
            {
                return "Setting : InternalID\r\nReason  : The InternalID must contain only alphanumeric characters.\r\nTo Fix  : Please input only letter or number characters.";
            }

            if (internalID.Length > 2)
            {
                return "Setting : InternalID\r\nReason  : The InternalID has a maximum length of 2.\r\nTo Fix  : Please reduce the number of characters.";
            }

            return "";
        }

        /// <summary>
        /// Unlike the InternalID check, an empty name is rejected here. A double quote anywhere is
        /// refused, then the length is capped at 40 characters.
        /// </summary>
        public static string ValidateNLPGOrganisationName(string OrganisationName)
        {
            if (string.IsNullOrEmpty(OrganisationName))
            {
                return "Setting : Organisation Name\r\nReason  : The Organisation Name cannot be null.\r\nTo Fix  : Please input the Organisation name.";
            }
            if (Regex.IsMatch(OrganisationName, "[\"]"))
            {
                return "Setting : Organisation Name\r\nReason  : The Organisation Name cannot contain the <\"> character.\r\nTo Fix  : Please edit the input to remove the character.";
            }
            if (OrganisationName.Length > 40)
            {
                return "Setting : Organisation Name\r\nReason  : The Organisation Name has a maximum length of 40.\r\nTo Fix  : Please reduce the number of characters.";
            }

            return "";
        }
        #endregion
    }
}
