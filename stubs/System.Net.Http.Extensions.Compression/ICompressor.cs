// Stand-in for the compression library's ICompressor, written from the project's own calls
// (002 TelvoliaService hands GZip and Deflate compressors to ClientCompressionHandler).
using System.IO;
using System.Threading.Tasks;

namespace System.Net.Http.Extensions.Compression.Core.Interfaces
{
	public interface ICompressor
	{
		/// <summary>The Content-Encoding / Accept-Encoding token, e.g. "gzip".</summary>
		string EncodingType { get; }

		Task Compress(Stream source, Stream destination);

		Task Decompress(Stream source, Stream destination);
	}
}
