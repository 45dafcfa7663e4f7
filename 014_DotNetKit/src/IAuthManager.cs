/*
 * Declares asynchronous sign-in, token, license and user-data operations, plus two synchronous
 * sign-in state checks; each token getter returns a string.
 */
using System.Threading;
using System.Threading.Tasks;

namespace DotNetKit;

public interface IAuthManager
{
    Task<string> GetBrimetoIdTokenAsync();

    Task<string> GetBrimetoAccessTokenAsync();

    Task<string> GetAtcProfileTokenAsync();

    Task RefreshTokenAsync();

    Task RequestTokenAsync();

    bool IsSignedInToTeklaAccount();

    bool IsSignedOut();

    Task<bool> SignOutAsync();

    Task<TeklaLicense> SetLicenseAsync(string licenseNameId);

    Task<TeklaLicense> GetCurrentSelectedLicenseAsync();

    Task<TeklaLauncherUserData> GetUserDataAndLicensesAsync();

    Task<object> RequestModelSharingAuthorizationAsync(string licenseName);

    Task<TeklaLauncherUserData> GetUserDataAsync();

    /// <summary>
    /// The token is typed object, matching what RequestModelSharingAuthorizationAsync returns, and
    /// the release can be cancelled.
    /// </summary>
    Task<bool> ReleaseModelSharingAuthorizationAsync(object authorizationToken, CancellationToken cancellationToken);

    object GetAuthManager();
}
