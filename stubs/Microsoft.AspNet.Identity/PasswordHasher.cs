// Stand-in for ASP.NET Identity's PasswordHasher (not served): verifies its (v2) password hashes through the served Microsoft.Extensions.Identity.Core in IdentityV2 compatibility mode.
using Microsoft.Extensions.Options;
using Core = Microsoft.AspNetCore.Identity;

namespace Microsoft.AspNet.Identity
{
    public enum PasswordVerificationResult
    {
        Failed = 0,
        Success = 1,
        SuccessRehashNeeded = 2
    }

    public class PasswordHasher
    {
        private readonly Core.PasswordHasher<object> hasher = new Core.PasswordHasher<object>(
            Options.Create(new Core.PasswordHasherOptions { CompatibilityMode = Core.PasswordHasherCompatibilityMode.IdentityV2 }));

        public PasswordVerificationResult VerifyHashedPassword(string hashedPassword, string providedPassword)
        {
            return (PasswordVerificationResult)hasher.VerifyHashedPassword(null, hashedPassword, providedPassword);
        }
    }
}
