/*
 * Declares the transformer's enumerations as types nested in one class, so other code names them
 * through it, e.g. Enumerations.TransformDataModeTypes.
 */
namespace DalnoFen.AppTransformer.Usercontrol.Enumerations
{
    /// <summary>
    /// Enumerations of the transformer: the wizard modes and the German form control types shown
    /// in the transformer grid.
    /// </summary>
    public class Enumerations
    {
        public enum TransformDataModeTypes
        {
            SqlTable_To_IxtaTo,
            IxtaTo_To_SqlTable,
            Html_To_IxtaTo
        }

        /// <summary>
        /// None is 0, the default of an unassigned value of this type; no member has an explicit
        /// number, so values follow declaration order and inserting a member shifts every later
        /// value.
        /// </summary>
        public enum FormControlTypesExtended
        {
            None,
            Zahlenfeld_ganzzahlig,
            Zahlenfeld_dezimal,
            Datumserfassung,
            Zeiterfassung,
            Datums_Zeiterfassung,
            Zeitstempel,
            Textfeld_einzeilig,
            Textfeld_mehrzeilig,
            Textfeld_nurZiffern,
            Textfeld_nurGrossbuchstaben,
            Telefonnummernfeld,
            EMailfeld,
            Kontrollkästchen,
            Optionsfelder,
            Auswahlliste,
            Barcode_QRCode,
            Bewertungssterne,
            Bild,
            Foto,
            Unterschrift,
            Zeichnung,
            GPS_Koordinaten,
            Dokument,
            Beschreibungstext,
            Punkteskala,
            Formel,
            Audio_Aufnahme
        }

        /// <summary>
        /// Here too None, at 0, is the default value.
        /// </summary>
        public enum FormControlValuePropertyTypes
        {
            None,
            Timestamp,
            Description,
            FileName,
            FileFormat,
            Accuracy,
            Altitude,
            Latitude,
            Longitude,
            LocationName
        }

        public enum EmptyControlValuePropertyType
        {
            /// <summary>
            /// Only the first two are pinned; the rest count on from Id, so AppId is 2 and JSON is
            /// 9.
            /// </summary>
            TimeStamp = 0, Id = 1, AppId, AppName, AppVersion, CreatorAppVersion, XMLVersion, DoneUserId, PDFReport, JSON
        }
    }
}
