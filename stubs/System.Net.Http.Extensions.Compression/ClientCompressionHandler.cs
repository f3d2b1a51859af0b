// Stand-in for the compression library's ClientCompressionHandler, written from the project's own
// calls: 002 TelvoliaService builds it with an array of compressors and no inner handler, and
// passes it to HttpClient. It asks for the compressors' encodings and decompresses a reply whose
// Content-Encoding one of them handles.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http.Extensions.Compression.Core.Interfaces;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace System.Net.Http.Extensions.Compression.Client
{
	public class ClientCompressionHandler : DelegatingHandler
	{
		private readonly ICompressor[] _compressors;

		public ClientCompressionHandler(ICompressor[] compressors)
			: base(new HttpClientHandler())
		{
			_compressors = compressors ?? new ICompressor[0];
		}

		protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
		{
			foreach (ICompressor compressor in _compressors)
			{
				if (!request.Headers.AcceptEncoding.Any(e => string.Equals(e.Value, compressor.EncodingType, StringComparison.OrdinalIgnoreCase)))
					request.Headers.AcceptEncoding.Add(new StringWithQualityHeaderValue(compressor.EncodingType));
			}

			HttpResponseMessage response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
			HttpContent content = response.Content;
			if (content == null || content.Headers.ContentEncoding.Count == 0)
				return response;

			// The last encoding listed was applied last, so it is undone first.
			string encoding = content.Headers.ContentEncoding.Last();
			ICompressor match = _compressors.FirstOrDefault(c => string.Equals(c.EncodingType, encoding, StringComparison.OrdinalIgnoreCase));
			if (match == null)
				return response;

			MemoryStream decompressed = new MemoryStream();
			using (Stream compressed = await content.ReadAsStreamAsync(cancellationToken).ConfigureAwait(false))
				await match.Decompress(compressed, decompressed).ConfigureAwait(false);
			decompressed.Position = 0;

			StreamContent result = new StreamContent(decompressed);
			foreach (KeyValuePair<string, IEnumerable<string>> header in content.Headers)
			{
				if (string.Equals(header.Key, "Content-Encoding", StringComparison.OrdinalIgnoreCase)
					|| string.Equals(header.Key, "Content-Length", StringComparison.OrdinalIgnoreCase))
					continue;
				result.Headers.TryAddWithoutValidation(header.Key, header.Value);
			}
			List<string> rest = content.Headers.ContentEncoding.ToList();
			rest.RemoveAt(rest.Count - 1);
			foreach (string e in rest)
				result.Headers.ContentEncoding.Add(e);
			result.Headers.ContentLength = decompressed.Length;

			response.Content = result;
			content.Dispose();
			return response;
		}
	}
}
