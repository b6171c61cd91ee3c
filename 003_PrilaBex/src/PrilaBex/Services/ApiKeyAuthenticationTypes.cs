/*
 * Holds the API key scheme name and the possible API-client authentication outcomes.
 */
namespace PrilaBex.Services;

public enum ApiClientResult
{
    NotAnApiClient,
    Authenticated,
    Rejected
}

public static class ApiKeyDefaults
{
    public const string Scheme = "DralanexApiKey";
}
