/*
 * The handler under the mod manager's web clients. It follows no redirect itself, so the callers
 * judge every Location. With a base address set (a server here that answers for GitHub, the mods
 * wiki and Nexus Mods), https://host/path?query is sent to <base>host/path?query instead; the
 * callers still build, judge and report the real addresses. Without one, requests go where they say.
 */
namespace ModManager.Adapters;

internal sealed class WebBase(Uri? baseAddress) : DelegatingHandler(new HttpClientHandler { AllowAutoRedirect = false })
{
    protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        if (baseAddress is not null && request.RequestUri is { } uri)
        {
            request.RequestUri = new Uri(baseAddress, uri.Host + uri.PathAndQuery);
        }
        return base.SendAsync(request, cancellationToken);
    }
}
