/*
 * Plain data holder pairing a report's raw byte content with its file name.
 */
using DalnoFen.Interfaces.Results;

namespace DalnoFen.Models.Result
{
    public class ResultReport : IResultReport
    {
        public byte[] Content { get; set; }
        public string Filename { get; set; }
    }
}
