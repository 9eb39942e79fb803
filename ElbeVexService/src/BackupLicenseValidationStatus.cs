/*
 * Names the three results a backup license validation can report.
 */
using System.Text.Json;
using ElbeVex.Core;

namespace ElbeVex.Service;

public enum BackupLicenseValidationStatus
{
    Valid,
    InvalidOrExpired,
    ValidationUnavailable
}
