/*
 * Decides whether backups may run under a license. A saved, encrypted license key is checked first
 * against a cached details file and then against the remote /validate endpoint, falling back to
 * offline evidence when the request throws. Without a key, a 7-day trial is computed from the
 * earlier of two stored start dates, one in a file and one in the registry; once the trial runs
 * out, a registry marker keeps it invalid afterward. The three constructor paths are the shared
 * state: the key file, the details file (written on online success, deleted on rejection) and the
 * trial date file.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Net.NetworkInformation;
using System.Linq;
using Newtonsoft.Json;
using Microsoft.Win32;
using ElbeVex.Core;

namespace ElbeVex.Service
{
    public class LicenseService
    {
        private const string ApiBaseUrl = "https://licensing.example";
        /// <summary>
        /// One static client is shared by every instance, so every validation request goes through
        /// the same connection pool.
        /// </summary>
        private static readonly HttpClient HttpClient = new HttpClient();

        /// <summary>
        /// Key under HKCU holding two encrypted, Base64-encoded values: the trial start date
        /// (RegValueName) and the trial-used marker (BurnFlagValueName).
        /// </summary>
        private static readonly string RegPath = @"Software\Classes\CLSID\{B54F3A21-4E81-4C1E-815F-2A676E784112}";
        private static readonly string RegValueName = "SystemData";
        private static readonly string BurnFlagValueName = "SystemConfig";

        private readonly string _licenseKeyPath;
        private readonly string _licenseDetailsPath;
        private readonly string _trialDetailsPath;

        public LicenseService(string licenseKeyPath, string licenseDetailsPath, string trialDetailsPath)
        {
            _licenseKeyPath = licenseKeyPath;
            _licenseDetailsPath = licenseDetailsPath;
            _trialDetailsPath = trialDetailsPath;
        }

        public async Task<bool> IsLicenseValidAsync(CancellationToken cancellationToken)
        {
            // Every status other than Valid maps to false, including ValidationUnavailable.
            return await ValidateLicenseForBackupAsync(cancellationToken) == BackupLicenseValidationStatus.Valid;
        }

        /// <summary>
        /// Same evidence used when online validation fails. A license key still on disk wins
        /// over trial.
        /// </summary>
        public bool HasUsableOfflineEntitlementForBackup()
        {
            var key = GetSavedLicenseKey();
            // Once a key is present the trial is never consulted, even when the cached details are
            // missing or expired.
            if (!string.IsNullOrWhiteSpace(key))
                return IsCachedFullLicenseStillValid();
            var trial = CheckTrialStatus();
            return string.Equals(trial.validation_status, "valid", StringComparison.OrdinalIgnoreCase)
                   && string.Equals(trial.LicenseType, "Trial", StringComparison.OrdinalIgnoreCase);
        }

        public async Task<BackupLicenseValidationStatus> ValidateLicenseForBackupAsync(CancellationToken cancellationToken)
        {
            string licenseKey = GetSavedLicenseKey();
            if (!string.IsNullOrWhiteSpace(licenseKey))
            {
                // Cached details that are valid, Full (or untyped) and not past expiry skip the
                // network call entirely.
                if (IsCachedFullLicenseStillValid())
                    return BackupLicenseValidationStatus.Valid;

                try
                {
                    var requestBody = new
                    {
                        LicenseKey = licenseKey,
                        MacAddress = GetMacAddress()
                    };

                    var json = JsonConvert.SerializeObject(requestBody);
                    using (var content = new StringContent(json, Encoding.UTF8, "application/json"))
                    using (var response = await HttpClient.PostAsync(ApiBaseUrl + "/validate", content, cancellationToken))
                    {
                        // The body is read before the status check so that a successful response
                        // can be stored verbatim below.
                        var responseString = await response.Content.ReadAsStringAsync(cancellationToken);
                        if (response.IsSuccessStatusCode)
                        {
                            var details = JsonConvert.DeserializeObject<ValidateResponse>(responseString);
                            if (details != null && string.Equals(details.validation_status, "valid", StringComparison.OrdinalIgnoreCase))
                            {
                                // The raw response is cached as is; IsCachedFullLicenseStillValid
                                // and GetCachedLicenseSnapshot deserialize it later. A failed
                                // write throws into the catch below.
                                File.WriteAllText(_licenseDetailsPath, responseString);
                                return BackupLicenseValidationStatus.Valid;
                            }
                        }

                        // A non-success status, a null body or any status other than valid removes
                        // the cache, so the offline fallback no longer accepts it.
                        TryDeleteLicenseDetails();
                        return BackupLicenseValidationStatus.InvalidOrExpired;
                    }
                }
                catch
                {
                    // Any exception from the request, JSON parsing or the cache write lands here;
                    // with a key present this rests only on the cached details, never on the
                    // trial.
                    return HasUsableOfflineEntitlementForBackup()
                        ? BackupLicenseValidationStatus.Valid
                        : BackupLicenseValidationStatus.ValidationUnavailable;
                }
            }

            // Reached only when no key could be read, whether the file is missing or decoding
            // failed.
            var trialResult = CheckTrialStatus();
            return string.Equals(trialResult.validation_status, "valid", StringComparison.OrdinalIgnoreCase)
                   && string.Equals(trialResult.LicenseType, "Trial", StringComparison.OrdinalIgnoreCase)
                ? BackupLicenseValidationStatus.Valid
                : BackupLicenseValidationStatus.InvalidOrExpired;
        }

        /// <summary>
        /// Returns the cached license details, or the trial state when none are cached.
        /// </summary>
        public ValidateResponse GetCachedLicenseSnapshot()
        {
            try
            {
                if (File.Exists(_licenseDetailsPath))
                {
                    var json = File.ReadAllText(_licenseDetailsPath);
                    var details = JsonConvert.DeserializeObject<ValidateResponse>(json);
                    if (details != null)
                    {
                        // A blank type is reported as Full, matching
                        // IsCachedFullLicenseStillValid, which also accepts a blank type.
                        if (string.IsNullOrWhiteSpace(details.LicenseType))
                            details.LicenseType = "Full";

                        return details;
                    }
                }
            }
            catch
            {
                // Fall through to trial state snapshot.
            }

            // Also reached when the details file is unreadable, its JSON throws, or it
            // deserializes to null.
            return CheckTrialStatus();
        }

        public string GetMaskedSavedLicenseKey()
        {
            return MaskLicenseKey(GetSavedLicenseKey());
        }

        private bool IsCachedFullLicenseStillValid()
        {
            try
            {
                if (!File.Exists(_licenseDetailsPath))
                    return false;

                var json = File.ReadAllText(_licenseDetailsPath);
                var details = JsonConvert.DeserializeObject<ValidateResponse>(json);
                if (details == null)
                    return false;

                if (!string.Equals(details.validation_status, "valid", StringComparison.OrdinalIgnoreCase))
                    return false;

                // Only an explicit type other than Full rejects; a blank type passes.
                if (!string.IsNullOrWhiteSpace(details.LicenseType) &&
                    !string.Equals(details.LicenseType, "Full", StringComparison.OrdinalIgnoreCase))
                {
                    return false;
                }

                // The comparison is inclusive, so a license expiring today is still valid; a
                // missing or unparseable expires_at is treated as never expiring.
                if (DateTime.TryParse(details.expires_at, out var expiry))
                    return DateTime.Now.Date <= expiry.Date;

                return true;
            }
            catch
            {
                return false;
            }
        }

        private string GetSavedLicenseKey()
        {
            try
            {
                if (!File.Exists(_licenseKeyPath))
                    return string.Empty;

                // The file holds Base64 of EncryptionHelper output; any failure here yields an
                // empty string, which callers treat as no key.
                var encoded = File.ReadAllText(_licenseKeyPath).Trim();
                var encryptedBytes = Convert.FromBase64String(encoded);
                var decryptedBytes = EncryptionHelper.Decrypt(encryptedBytes);
                return Encoding.UTF8.GetString(decryptedBytes);
            }
            catch
            {
                return string.Empty;
            }
        }

        private static string MaskLicenseKey(string licenseKey)
        {
            if (string.IsNullOrWhiteSpace(licenseKey))
                return "Not available";

            var trimmed = licenseKey.Trim();
            // Keys of 8 characters or fewer are fully starred, e.g. six characters give "******";
            // longer ones keep four at each end, e.g. "ABCD1234EFGH" gives "ABCD...EFGH".
            if (trimmed.Length <= 8)
                return new string('*', trimmed.Length);

            return trimmed.Substring(0, 4) + "..." + trimmed.Substring(trimmed.Length - 4);
        }

        private void TryDeleteLicenseDetails()
        {
            try
            {
                if (File.Exists(_licenseDetailsPath))
                    File.Delete(_licenseDetailsPath);
            }
            catch
            {
                // Best-effort cleanup.
            }
        }

        /// <summary>
        /// Combines the file date, the registry date and the marker into a snapshot shaped like a
        /// server response; expiry writes the marker here.
        /// </summary>
        private ValidateResponse CheckTrialStatus()
        {
            var fileDate = ReadTrialDateFromFile();
            var registryDate = ReadTrialDateFromRegistryOptional();

            // The marker overrides any stored date, so removing or resetting the dates cannot
            // restore the trial.
            bool burned = IsMachineBurnedOptional();
            if (burned)
            {
                return new ValidateResponse
                {
                    validation_status = "invalid",
                    LicenseType = "None",
                    message = "Trial no longer available."
                };
            }

            DateTime? effectiveTrialDate = null;
            if (fileDate.HasValue && registryDate.HasValue)
            {
                // Taking the earlier date means a later date written into one store cannot
                // lengthen the trial.
                effectiveTrialDate = fileDate.Value.Date <= registryDate.Value.Date
                    ? fileDate.Value.Date
                    : registryDate.Value.Date;
            }
            else if (fileDate.HasValue)
            {
                effectiveTrialDate = fileDate.Value.Date;
            }
            else if (registryDate.HasValue)
            {
                effectiveTrialDate = registryDate.Value.Date;
                // A registry-only date restores the file copy; a file-only date is never written
                // back to the registry.
                TryWriteTrialFile(effectiveTrialDate.Value);
            }

            if (effectiveTrialDate.HasValue)
            {
                // Worked example: start day gives daysUsed 0 and daysLeft 7; seven days later
                // daysLeft is 0 and still valid; eight days later it is -1 and expired. A start
                // date in the future gives more than 7 days left.
                int daysUsed = (DateTime.Now.Date - effectiveTrialDate.Value.Date).Days;
                int daysLeft = 7 - daysUsed;

                if (daysLeft >= 0)
                {
                    return new ValidateResponse
                    {
                        validation_status = "valid",
                        LicenseType = "Trial",
                        DaysLeft = daysLeft,
                        expires_at = effectiveTrialDate.Value.Date.AddDays(7).ToString("yyyy-MM-dd"),
                        name = "Evaluation User",
                        message = $"Evaluation period: {daysLeft} days remaining."
                    };
                }

                // Written on the first call that sees expiry, so later calls return invalid at the
                // marker check even if both dates are deleted.
                MarkMachineAsBurnedOptional();
                return new ValidateResponse
                {
                    validation_status = "invalid",
                    LicenseType = "None",
                    message = "Trial expired."
                };
            }

            // Neither store has a date, and this code never creates one, so the trial is reported
            // invalid.
            return new ValidateResponse
            {
                validation_status = "invalid",
                LicenseType = "None",
                message = "Trial license expired."
            };
        }

        private DateTime? ReadTrialDateFromFile()
        {
            try
            {
                if (!File.Exists(_trialDetailsPath))
                    return null;

                string raw = File.ReadAllText(_trialDetailsPath).Trim();

                // TryParse uses the current culture; the time part is dropped so day arithmetic
                // works on whole dates.
                if (DateTime.TryParse(raw, out DateTime parsed))
                    return parsed.Date;
            }
            catch { }

            return null;
        }

        private void TryWriteTrialFile(DateTime date)
        {
            try
            {
                string directory = Path.GetDirectoryName(_trialDetailsPath);
                if (!string.IsNullOrWhiteSpace(directory))
                {
                    Directory.CreateDirectory(directory);
                }

                File.WriteAllText(_trialDetailsPath, date.ToString("yyyy-MM-dd"));
            }
            catch { }
        }

        private DateTime? ReadTrialDateFromRegistryOptional()
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(RegPath))
                {
                    // A missing key gives null through the conditional access, which returns null
                    // below.
                    string encodedDate = key?.GetValue(RegValueName) as string;
                    if (string.IsNullOrWhiteSpace(encodedDate))
                        return null;

                    byte[] encryptedBytes = Convert.FromBase64String(encodedDate);
                    byte[] decryptedBytes = EncryptionHelper.Decrypt(encryptedBytes);
                    string rawDate = Encoding.UTF8.GetString(decryptedBytes);

                    if (DateTime.TryParse(rawDate, out DateTime parsed))
                        return parsed.Date;
                }
            }
            catch { }

            return null;
        }

        private bool IsMachineBurnedOptional()
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(RegPath))
                {
                    string encodedDate = key?.GetValue(BurnFlagValueName) as string;
                    if (string.IsNullOrWhiteSpace(encodedDate))
                        return false;

                    byte[] encryptedBytes = Convert.FromBase64String(encodedDate);
                    byte[] decryptedBytes = EncryptionHelper.Decrypt(encryptedBytes);
                    string rawDate = Encoding.UTF8.GetString(decryptedBytes);

                    // Matches, case-insensitively, the text that MarkMachineAsBurnedOptional
                    // encrypts.
                    return string.Equals(rawDate, "SPENT", StringComparison.OrdinalIgnoreCase);
                }
            }
            catch { }

            return false;
        }

        private void MarkMachineAsBurnedOptional()
        {
            try
            {
                byte[] spentBytes = Encoding.UTF8.GetBytes("SPENT");
                byte[] encryptedBytes = EncryptionHelper.Encrypt(spentBytes);

                // CreateSubKey opens the key or creates it, so the marker can be written even when
                // no trial date was ever stored.
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegPath))
                {
                    key?.SetValue(BurnFlagValueName, Convert.ToBase64String(encryptedBytes));
                }
            }
            catch
            {
                // Optional burn marker only.
            }
        }
        /// <summary>
        /// Returns the first interface that is up, whose description lacks "virtual" and that has a
        /// non-empty address, formatted as colon-separated uppercase hex pairs such as
        /// "00:1A:2B:3C:4D:5E"; it is sent with each validation request.
        /// </summary>
        public string GetMacAddress()
        {
            try
            {
                var allNetworkInterface = NetworkInterface.GetAllNetworkInterfaces();

                foreach (NetworkInterface networkInterface in allNetworkInterface)
                {
                    if (networkInterface.OperationalStatus == OperationalStatus.Up &&
                        !networkInterface.Description.ToLower().Contains("virtual"))
                    {

                        PhysicalAddress addr = networkInterface.GetPhysicalAddress();
                        if (!string.IsNullOrWhiteSpace(addr.ToString()))
                        {
                            return string.Join(":", addr.GetAddressBytes().Select(b => b.ToString("X2")));
                        }
                    }
                }
            }
            catch { /* Fallback ignored */ }
            // Returned when no interface qualifies or enumeration throws.
            return "00:00:00:00:00:00";
        }
    }
}
