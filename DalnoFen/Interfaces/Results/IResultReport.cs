/*
 * Carries a report file as raw bytes plus its file name.
 */
namespace DalnoFen.Interfaces.Results
{
    public interface IResultReport
    {
        byte[] Content { get; set; }
        string Filename { get; set; }
    }
}
