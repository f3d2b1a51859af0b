// Stand-in for the compression library's DeflateCompressor, written from the project's own calls
// (002 TelvoliaService). Compresses and decompresses with System.IO.Compression.
using System.IO;
using System.IO.Compression;
using System.Net.Http.Extensions.Compression.Core.Interfaces;
using System.Threading.Tasks;

namespace System.Net.Http.Extensions.Compression.Core.Compressors
{
	public class DeflateCompressor : ICompressor
	{
		public virtual string EncodingType => "deflate";

		public async Task Compress(Stream source, Stream destination)
		{
			using (DeflateStream zip = new DeflateStream(destination, CompressionMode.Compress, true))
				await source.CopyToAsync(zip).ConfigureAwait(false);
		}

		public async Task Decompress(Stream source, Stream destination)
		{
			using (DeflateStream zip = new DeflateStream(source, CompressionMode.Decompress, true))
				await zip.CopyToAsync(destination).ConfigureAwait(false);
		}
	}
}
