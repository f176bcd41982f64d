using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Avalonia.Services
{
	/// <summary>
	/// HTTP client for the local Caja REST receiver at
	/// <c>/api/ordenes</c>. Sends a <see cref="OrdenVenta"/> as JSON along
	/// with the configured pairing key, and reports success or failure.
	/// </summary>
	public sealed class LocalCajaClient
	{

		private readonly HttpClient httpClient;

		public LocalCajaClient(HttpClient httpClient)
		{
			this.httpClient = httpClient;
		}

		/// <summary>
		/// Transmits <paramref name="orden"/> to the Caja application. Returns
		/// <c>true</c> on success (HTTP 2xx), <c>false</c> otherwise, with
		/// the response body or reason in <paramref name="errorMessage"/>.
		/// </summary>
		public async Task<(bool success, string errorMessage)> SendOrderAsync(
			Uri cajaBaseUri,
			string pairingKey,
			OrdenVenta orden,
			CancellationToken cancellationToken = default)
		{

			// The leading slash makes the path absolute, so any path segment on cajaBaseUri is
			// replaced, not appended.
			Uri endpoint = new(cajaBaseUri, "/api/ordenes");

			string json = JSonUtils.SerializeObject(orden, false);

			using HttpRequestMessage request = new(HttpMethod.Post, endpoint)
			{
				Content = new StringContent(json, Encoding.UTF8, "application/json"),
			};
			// The header is only sent when a key is configured; null or empty means no pairing
			// key.
			if (!string.IsNullOrEmpty(pairingKey))
			{
				request.Headers.Add("X-Calmefen-Pairing-Key", pairingKey);
			}

			try
			{
				using HttpResponseMessage response = await httpClient
					.SendAsync(request, cancellationToken)
					.ConfigureAwait(false);

				string body = await response.Content.ReadAsStringAsync(cancellationToken)
					.ConfigureAwait(false);

				// Non-2xx responses are reported as failures, not exceptions; an empty body falls
				// back to the reason phrase.
				return (response.IsSuccessStatusCode, string.IsNullOrWhiteSpace(body) ? (response.ReasonPhrase ?? string.Empty) : body);
			}
			catch (Exception ex)
			{
				// Network errors and cancellation are also turned into a false result, so callers
				// never need to catch.
				return (false, "No se pudo contactar a la caja: " + ex.Message);
			}
		}

	}
}
