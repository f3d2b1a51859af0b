/*
 * A plain carrier for one piece of chunked content and its position.
 */
namespace DalnoFen.Models
{
    public class ChunkPart : NotifyBase
    {
        public string Id;
        public long Position;
        public string Chunk;
        public long Sequence;

        public long Length;
    }
}
