/*
 * Abstracts a cloud storage backend that addresses folders by ID strings. It covers authorisation
 * through a manual URL and a code exchange, browsing, creating, naming and deleting folders,
 * uploading a file with optional progress reporting and cancellation, and retention cleanup that
 * reports its counts and messages in a RetentionExecutionResult. No implementation is given here.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ElbeVex.Core
{
    public interface ICloudStorageService
    {
        Task<bool> IsReadyAsync();
        Exception LastReadinessException { get; }
        Task<string> GetManualAuthUrlAsync();
        Task ExchangeCodeForTokenAsync(string code);
        Task RevokeAccessAsync();
        Task<CloudFolder> GetRootFolderAsync();
        Task<List<CloudFolder>> ListFoldersAsync(string parentId);
        Task<string> CreateFolderAsync(string folderName, string? parentFolderId = null);
        Task<string> GetFolderNameByIdAsync(string folderId);
        Task<string> GetFolderPathAsync(string folderId);
        Task DeleteFolderAsync(string folderId);
        Task<bool> FolderExistsAsync(string folderId);
        Task<string> EnsureFolderPathAsync(string relativePath, string? rootFolderId = null);
        Task UploadFileAsync(
            string filePath,
            string folderId,
            IProgress<CloudUploadProgress>? progress = null,
            CancellationToken cancellationToken = default);
        Task<RetentionExecutionResult> EnforceRetentionAsync(string folderId, int retentionDays);
    }
}
