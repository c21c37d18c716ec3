// Stand-in for Spotify's web API: the client-credentials token call and the track search, answered from a
// small catalogue (tracks.json), matched on the track name and paged 20 at a time.
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace StandIn.Servers
{
    /// <summary>
    /// Serves a token call and a track search from a JSON catalogue loaded once; tokens it hands
    /// out are kept in memory and checked by the search.
    /// </summary>
    public sealed class SpotifyApi
    {
        private const int PageSize = 20;
        private readonly List<CatalogueTrack> mlstTracks;
        private readonly ConcurrentDictionary<string, bool> mdicTokens = new ConcurrentDictionary<string, bool>();

        public SpotifyApi(string sCatalogue) =>
            mlstTracks = JsonSerializer.Deserialize<List<CatalogueTrack>>(File.ReadAllText(sCatalogue), new JsonSerializerOptions { PropertyNameCaseInsensitive = true });

        public void Map(WebApplication app)
        {
            app.MapPost("/api/token", async (HttpRequest request) =>
            {
                // Client credentials: a Basic header holding an id and a secret, neither empty.
                string sHeader = request.Headers.Authorization.ToString();
                string[] credentials = sHeader.StartsWith("Basic ")
                    ? Encoding.UTF8.GetString(Convert.FromBase64String(sHeader.Substring(6))).Split(':', 2) : Array.Empty<string>();
                // Any non-empty id and secret pass; the real service checks them against
                // registered apps.
                if (credentials.Length != 2 || credentials[0].Length == 0 || credentials[1].Length == 0)
                    return Results.Json(new { error = "invalid_client" }, statusCode: 400);
                // The grant comes in a form body, as the service requires.
                if (!request.HasFormContentType || (await request.ReadFormAsync())["grant_type"] != "client_credentials")
                    return Results.Json(new { error = "unsupported_grant_type", error_description = "grant_type parameter is missing" }, statusCode: 400);
                string sToken = Convert.ToHexString(RandomNumberGenerator.GetBytes(16));
                // Tokens are never removed, so unlike the real service's tokens they do not expire
                // after the stated hour.
                mdicTokens[sToken] = true;
                return Results.Json(new { access_token = sToken, token_type = "Bearer", expires_in = 3600 });
            });

            app.MapGet("/v1/search", (HttpRequest request, string q, int? offset) =>
            {
                string sHeader = request.Headers.Authorization.ToString();
                if (!sHeader.StartsWith("Bearer ") || !mdicTokens.ContainsKey(sHeader.Substring(7)))
                    return Results.Json(new { error = new { status = 401, message = "Invalid access token" } }, statusCode: 401);
                int iOffset = offset ?? 0;
                // Only the track name is matched and no limit parameter is read, so a page holds
                // at most 20 items, whereas the real search also matches artists and albums and
                // honours limit.
                var matches = mlstTracks.Where(t => t.Name.Contains(q ?? string.Empty, StringComparison.OrdinalIgnoreCase)).ToList();
                string Page(int i) => $"https://api.spotify.com/v1/search?query={Uri.EscapeDataString(q)}&type=track&offset={i}&limit={PageSize}";
                return Results.Json(new
                {
                    tracks = new
                    {
                        href = Page(iOffset),
                        items = matches.Skip(iOffset).Take(PageSize).Select(Item),
                        limit = PageSize,
                        next = iOffset + PageSize < matches.Count ? Page(iOffset + PageSize) : null,
                        offset = iOffset,
                        previous = iOffset > 0 ? Page(Math.Max(iOffset - PageSize, 0)) : null,
                        total = matches.Count,
                    },
                });
            });
        }

        private static object Link(string sKind, string sId) => new
        {
            external_urls = new { spotify = $"https://open.spotify.com/{sKind}/{sId}" },
            href = $"https://api.spotify.com/v1/{sKind}s/{sId}",
            id = sId,
            type = sKind,
            uri = $"spotify:{sKind}:{sId}",
        };

        private static object Artist(CatalogueTrack track) => Merge(Link("artist", track.ArtistId), new { name = track.Artist });

        private static object Item(CatalogueTrack track, int iIndex) => Merge(Link("track", track.Id), new
        {
            album = Merge(Link("album", track.AlbumId), new
            {
                album_type = "album",
                artists = new[] { Artist(track) },
                images = new[] { 640, 300, 64 }.Select(i => new { height = i, url = $"https://i.scdn.co/image/{track.AlbumId}{i}", width = i }),
                name = track.Album,
                release_date = track.Year,
                release_date_precision = "year",
                total_tracks = 12,
            }),
            artists = new[] { Artist(track) },
            disc_number = 1,
            duration_ms = track.DurationMs,
            @explicit = false,
            external_ids = new { isrc = "XX" + track.Id.ToUpperInvariant() },
            is_local = false,
            is_playable = true,
            name = track.Name,
            popularity = 50,
            preview_url = $"https://p.scdn.co/mp3-preview/{track.Id}",
            track_number = iIndex + 1,
        });

        private static Dictionary<string, object> Merge(object first, object second) =>
            new[] { first, second }.SelectMany(o => o.GetType().GetProperties().Select(p => (p.Name, Value: p.GetValue(o))))
                .ToDictionary(p => p.Name, p => p.Value);

        private sealed class CatalogueTrack
        {
            public string Id { get; set; }
            public string Name { get; set; }
            public string Artist { get; set; }
            public string ArtistId { get; set; }
            public string Album { get; set; }
            public string AlbumId { get; set; }
            public string Year { get; set; }
            public int DurationMs { get; set; }
        }
    }
}
