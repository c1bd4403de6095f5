/*
 * Turns a database-unavailability reason into the message shown to the user. The cases that report
 * a bad element or schema value embed the offending value in square brackets, and any value
 * without a case throws.
 */
using System;

namespace GalveVio
{
    public static class ReasonOfUnavailabilityToString
    {
        /// <summary>
        /// detectedInvalidData is used only by the element and schema cases; a null value
        /// concatenates as empty text, giving "[]".
        /// </summary>
        public static string Convert(ReasonOfDbUnavailability reasonEnum, string detectedInvalidData)
        {
            switch (reasonEnum)
            {
                case ReasonOfDbUnavailability.None:
                    return "Not present, please rebuild the scenery database."; //we do not send none, when the database is there
                case ReasonOfDbUnavailability.BuildingOfDbInProgress:
                    return "Building of database in progress";
                case ReasonOfDbUnavailability.NoDatabaseFilesPresent:
                    return "Not present, please rebuild the scenery database."; //again: we would not send this event, when the database is not present
                case ReasonOfDbUnavailability.NavDataUpdating:
                    return "NavData update in proogress.";
                case ReasonOfDbUnavailability.MissingDatabaseNodeOnXml:
                    return "Missing database element on the configuration file database.xml. Please rebuild the scenery database in GalbeRia-System.";
                case ReasonOfDbUnavailability.AvailableElementValueNotValid:
                    // For example AvailableElementValueNotValid with "xyz" gives "Invalid
                    // available element in database.xml [xyz], please rebuild the scenery
                    // database."
                    return "Invalid available element in database.xml [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.VersionElementValueNotValid:
                    return "Invalid version element in database.xml, [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.TimestampElementValueNotValid:
                    return "Invalid timestamp element in database.xml, [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.FilenameElementValueNotValid:
                    return "Invalid filename element in database.xml, [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.HashElementValueNotValid:
                    return "Invalid hash element in database.xml, [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.ReasonOfDbUnavailabilityElementValueNotValid:
                    return "Invalid reason element in database.xml, [" + detectedInvalidData + "], please rebuild the scenery database.";
                case ReasonOfDbUnavailability.ServiceUnavailable:
                    return "Service unavailable";
                case ReasonOfDbUnavailability.InvalidFileSize:
                    return "Invalid file size of file database.bin please rebuild the scenery database.";
                case ReasonOfDbUnavailability.SchemaElementValueNotValid:
                    return "Invalid schema element [" + detectedInvalidData + "], please rebuild the scenery database.";
                default:
                    // Any value without a case, such as an integer cast to the enum that matches
                    // no member, throws instead of returning a message.
                    throw new Exception($"Databse unavailable due to unknown reason {reasonEnum}");
            }
        }
    }

}
