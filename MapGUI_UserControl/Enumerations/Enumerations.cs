/*
 * Groups the numeric values for the value properties of each control kind.
 */
namespace MapGUI_UserControl.Enumerations
{
    internal class Enumerations
    {
        /// <summary>
        /// Numeric values do not follow declaration order. Description is listed after FileName but
        /// holds 0, so casts rely on the numbers, not on position.
        /// </summary>
        public enum CameraDrawingAudioControlValuePropertyTypes
        {
            TimeStamp = 1,
            GUID = 2,
            Path = 3,
            FileName = 4,
            Description = 0,
            FileFormat = 5
        }

        public enum EmptyControlValuePropertyType
        {
            /// <summary>
            /// Only the first two members are numbered explicitly. The rest count on from Id, so
            /// AppId is 2 and JSON is 9.
            /// </summary>
            TimeStamp = 0, Id = 1, AppId, AppName, AppVersion, CreatorAppVersion, XMLVersion, DoneUserId, PDFReport, JSON
        }

        /// <summary>
        /// GPS measurement fields occupy 0 to 4, and TimeStamp and GUID follow at 5 and 6.
        /// </summary>
        public enum GPSControlValuePropertyTypes
        {
            TimeStamp = 5,
            GUID = 6,
            Accuracy = 0,
            Altitude = 1,
            Latitude = 2,
            Longitude = 3,
            LocationName = 4
        }

        public enum ImageDocumentControlValuePropertyTypes
        {
            TimeStamp = 0,
            GUID = 1,
            Path = 2,
            FileName = 3,
            FileFormat = 4,
        }

        public enum SignatureControlValuePropertyTypes
        {
            TimeStamp = 1,
            GUID = 2,
            SignatureData = 0,
            Path = 3,
            FileName = 4,
            FileFormat = 5,
        }

        public enum StandardControlValuePropertyTypes
        {
            TimeStamp = 0,
            GUID = 1,
        }
    }
}
