// Stand-in for the compression library's GZipCompressor, written from the project's own calls
// (002 TelvoliaService). Compresses and decompresses with System.IO.Compression.
using System.IO;
using System.IO.Compression;
using System.Net.Http.Extensions.Compression.Core.Interfaces;
using System.Threading.Tasks;

namespace System.Net.Http.Extensions.Compression.Core.Compressors
{
	public class GZipCompressor : ICompressor
	{
		public virtual string EncodingType => "gzip";

		public async Task Compress(Stream source, Stream destination)
		{
			using (GZipStream zip = new GZipStream(destination, CompressionMode.Compress, true))
				await source.CopyToAsync(zip).ConfigureAwait(false);
		}

		public async Task Decompress(Stream source, Stream destination)
		{
			using (GZipStream zip = new GZipStream(source, CompressionMode.Decompress, true))
				await zip.CopyToAsync(destination).ConfigureAwait(false);
		}
	}
}
