// Stand-in for the Prilerio.Licensing package (not served by any registry), written for this project.
// The licence server it talks to cannot be had, so this client never licenses anything: the offline
// and online checks answer unlicensed with a message, and activation, validation and deactivation are
// refused. Only the members the engine and editor call.
namespace Prilerio.Licensing;

public enum LicenseState { Unknown, Licensed, GracePeriod, Revoked, Expired }

public sealed class LicenseOptions
{
    public string ServerUrl { get; set; } = "";
    public string PublicKey { get; set; } = "";
    public List<int> ProductIds { get; set; } = new();
    public string AppId { get; set; } = "";
    public string AppVersion { get; set; } = "";
}

public sealed class LicenseStatus
{
    public LicenseState State { get; init; }
    public string Message { get; init; } = "";
    public string LicenseKey { get; init; } = "";
    public string MaskedKey => LicenseKey.Length <= 4 ? LicenseKey : new string('*', LicenseKey.Length - 4) + LicenseKey[^4..];
    public string Tier { get; init; } = "";
    public int SeatsUsed { get; init; }
    public int SeatsTotal { get; init; }
    public DateTimeOffset? ExpiresAt { get; init; }
    public bool IsLicensed => State is LicenseState.Licensed or LicenseState.GracePeriod;
    public override string ToString() => $"{State}: {Message}";
}

public sealed class LicenseResult
{
    public bool Success { get; init; }
    public string Message { get; init; } = "";
    public LicenseStatus? Status { get; init; }
}

public sealed class LicenseClient
{
    private const string Unreachable = "The licence server cannot be reached; no licence is active.";
    private readonly LicenseOptions _options;

    public LicenseClient(LicenseOptions options) => _options = options ?? throw new ArgumentNullException(nameof(options));

    public LicenseStatus Status { get; } = new() { State = LicenseState.Unknown, Message = Unreachable };

    public bool IsRefreshDue => false;

    public LicenseStatus CheckOffline() => Status;

    public Task<LicenseStatus> StartupCheckAsync(CancellationToken cancellationToken = default) => Task.FromResult(Status);

    public Task<LicenseResult> ActivateAsync(string licenseKey) => Refused();

    public Task<LicenseResult> ValidateAsync() => Refused();

    public Task<LicenseResult> DeactivateAsync() => Refused();

    private Task<LicenseResult> Refused() =>
        Task.FromResult(new LicenseResult { Success = false, Message = $"{_options.ServerUrl}: {Unreachable}", Status = Status });
}
