/*
 * Wraps Microsoft Graph drive-item calls for OneDrive: fetching an item or its children by id,
 * creating a child folder, deleting an item, and finding a folder id from a path. The path helpers
 * turn Graph parent paths such as "/drive/root:/A/B" into backslash-separated relative paths
 * ("A\B"). BuildChildPathFromParentAsync turns those back into slash form for path lookups from
 * the drive root. TryGetFolderAsync returns null and TryResolveChildFolderIdByPathAsync returns an
 * empty string when nothing is found, while the other calls let Graph exceptions reach the caller.
 * IsNotFound, IsAccessDenied and IsConflict sort an ApiException by status code or message text,
 * and no state is shared between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Microsoft.Graph;
using Microsoft.Graph.Drives.Item.Items.Item;
using Microsoft.Graph.Drives.Item.Items.Item.Children;
using Microsoft.Graph.Models;
using Microsoft.Kiota.Abstractions;

namespace ElbeVex.Service
{
    internal static class OneDriveDriveItemHelper
    {
        /// <summary>
        /// Returns the item only when it exists, is not deleted and has a folder facet, and returns
        /// null in every other case, including a not-found ApiException. Any other error is logged
        /// with the status and rethrown, and accountId is used only in the log messages.
        /// </summary>
        public static async Task<DriveItem?> TryGetFolderAsync(
            GraphServiceClient client,
            string driveId,
            string folderId,
            ILogger logger,
            string accountId)
        {
            try
            {
                logger.LogInformation(
                    "Checking OneDrive folder for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}",
                    accountId,
                    driveId,
                    folderId);

                var item = await GetItemByIdAsync(
                    client,
                    driveId,
                    folderId,
                    static (dynamic requestConfiguration) =>
                    {
                        // The checks below read "folder" and "deleted", so both must stay
                        // selected; without "folder" every item would be rejected as a non-folder.
                        requestConfiguration.QueryParameters.Select = new[]
                        {
                            "id",
                            "name",
                            "folder",
                            "deleted"
                        };
                    });

                if (item is null)
                {
                    logger.LogWarning(
                        "OneDrive folder not found for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}",
                        accountId,
                        driveId,
                        folderId);

                    return null;
                }

                // A non-null Deleted facet means Graph still returned the item even though it is
                // marked deleted, so it is treated as missing.
                if (item.Deleted is not null)
                {
                    logger.LogWarning(
                        "OneDrive folder exists but is deleted for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}",
                        accountId,
                        driveId,
                        folderId);

                    return null;
                }

                if (item.Folder is null)
                {
                    logger.LogWarning(
                        "OneDrive item is not a folder for {AccountId}. DriveId = {DriveId}, ItemId = {FolderId}",
                        accountId,
                        driveId,
                        folderId);

                    return null;
                }

                logger.LogInformation(
                    "OneDrive folder resolved for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}, Name = {FolderName}",
                    accountId,
                    driveId,
                    folderId,
                    item.Name ?? string.Empty);

                return item;
            }
            catch (ApiException ex) when (IsNotFound(ex))
            {
                logger.LogWarning(
                    ex,
                    "OneDrive folder lookup returned 404 for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}",
                    accountId,
                    driveId,
                    folderId);

                return null;
            }
            catch (ApiException ex)
            {
                logger.LogError(
                    ex,
                    "OneDrive folder lookup failed for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}, Status = {Status}",
                    accountId,
                    driveId,
                    folderId,
                    ex.ResponseStatusCode);

                throw;
            }
            catch (Exception ex)
            {
                logger.LogError(
                    ex,
                    "OneDrive folder lookup failed for {AccountId}. DriveId = {DriveId}, FolderId = {FolderId}",
                    accountId,
                    driveId,
                    folderId);

                throw;
            }
        }

        /// <summary>
        /// Builds a path from the drive root to the named child, looks it up by path and returns
        /// its id only if it is a folder. Every failure returns an empty string, so callers must
        /// read "" as not found. For example, parent "root" with name "Docs" looks up "Docs", and a
        /// parent at "A\B" looks up "A/B/Docs".
        /// </summary>
        public static async Task<string> TryResolveChildFolderIdByPathAsync(
            GraphServiceClient client,
            string driveId,
            string parentFolderId,
            string folderName)
        {
            try
            {
                var childPath = string.Equals(parentFolderId, "root", StringComparison.OrdinalIgnoreCase)
                    ? folderName
                    : await BuildChildPathFromParentAsync(client, driveId, parentFolderId, folderName);

                // ItemWithPath is addressed from Root, so childPath must be relative to the drive
                // root and not to the parent.
                var item = await client.Drives[driveId].Root.ItemWithPath(childPath).GetAsync(requestConfiguration =>
                {
                    requestConfiguration.QueryParameters.Select = new[]
                    {
                        "id",
                        "name",
                        "folder"
                    };
                });

                // A file with the requested name, or an item without an id, gives the same empty
                // result as a missing folder.
                if (item?.Folder is null || string.IsNullOrWhiteSpace(item.Id))
                {
                    return string.Empty;
                }

                return item.Id;
            }
            catch (ApiException ex) when (IsNotFound(ex))
            {
                return string.Empty;
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// An empty parent path yields childName alone, whether the parent is the root or its
        /// lookup returned null.
        /// </summary>
        public static async Task<string> BuildChildPathFromParentAsync(
            GraphServiceClient client,
            string driveId,
            string parentFolderId,
            string childName)
        {
            var parentRelativePath = await GetRelativePathFromFolderIdAsync(client, driveId, parentFolderId);
            if (string.IsNullOrWhiteSpace(parentRelativePath))
            {
                return childName;
            }

            // GetRelativePathFromFolderIdAsync returns backslash form, so it is converted back to
            // slashes for Graph path addressing: "A\B" plus "Docs" gives "A/B/Docs".
            return parentRelativePath.Replace('\\', '/') + "/" + childName;
        }

        /// <summary>
        /// A blank id or "root" in any casing maps to an empty path. Otherwise the item's name is
        /// joined to its parentReference path and normalized. For example, parent
        /// "/drive/root:/Projects" with name "Reports" gives "Projects\Reports", and a top-level
        /// folder under "/drive/root:" gives "Reports".
        /// </summary>
        public static async Task<string> GetRelativePathFromFolderIdAsync(
            GraphServiceClient client,
            string driveId,
            string folderId)
        {
            if (string.IsNullOrWhiteSpace(folderId) ||
                string.Equals(folderId, "root", StringComparison.OrdinalIgnoreCase))
            {
                return string.Empty;
            }

            var item = await GetItemByIdAsync(
                client,
                driveId,
                folderId,
                static (dynamic requestConfiguration) =>
                {
                    requestConfiguration.QueryParameters.Select = new[]
                    {
                        "id",
                        "name",
                        "parentReference"
                    };
                });

            if (item is null)
            {
                return string.Empty;
            }

            var parentPath = item.ParentReference?.Path ?? string.Empty;
            var itemName = item.Name ?? string.Empty;

            // If the parent path is blank the name stands alone, and if the name is blank the
            // parent path stands alone, so no stray "/" is added.
            var fullPath = string.IsNullOrWhiteSpace(parentPath)
                ? itemName
                : string.IsNullOrWhiteSpace(itemName)
                    ? parentPath
                    : parentPath + "/" + itemName;

            return NormalizeOneDriveRelativePath(fullPath);
        }

        /// <summary>
        /// Returns a single response without following any next-page link, so callers only see the
        /// first page of children.
        /// </summary>
        public static async Task<DriveItemCollectionResponse?> GetChildrenAsync(
            GraphServiceClient client,
            string driveId,
            string folderId,
            Action<object>? configure = null)
        {
            // "root" is matched in any casing and sent as lowercase "root", so "ROOT" also reaches
            // the drive's root alias.
            var effectiveId = string.Equals(folderId, "root", StringComparison.OrdinalIgnoreCase)
                ? "root"
                : folderId;

            return configure is null
                ? await client.Drives[driveId].Items[effectiveId].Children.GetAsync(requestConfiguration: null)
                : await client.Drives[driveId].Items[effectiveId].Children.GetAsync(configure);
        }

        /// <summary>
        /// Shared by TryGetFolderAsync and GetRelativePathFromFolderIdAsync, which pass callbacks
        /// that choose the returned fields. When no callback is given, an explicit null
        /// configuration is sent.
        /// </summary>
        public static async Task<DriveItem?> GetItemByIdAsync(
            GraphServiceClient client,
            string driveId,
            string itemId,
            Action<object>? configure = null)
        {
            var effectiveId = string.Equals(itemId, "root", StringComparison.OrdinalIgnoreCase)
                ? "root"
                : itemId;

            return configure is null
                ? await client.Drives[driveId].Items[effectiveId].GetAsync(requestConfiguration: null)
                : await client.Drives[driveId].Items[effectiveId].GetAsync(configure);
        }

        /// <summary>
        /// Refuses "root" in any casing before any request is made; every other id is sent
        /// unchanged.
        /// </summary>
        public static async Task DeleteItemByIdAsync(
            GraphServiceClient client,
            string driveId,
            string itemId)
        {
            if (string.Equals(itemId, "root", StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("Cannot delete the OneDrive root folder.");
            }

            await client.Drives[driveId].Items[itemId].DeleteAsync(requestConfiguration: null);
        }

        /// <summary>
        /// Posts the caller's DriveItem as a new child, so the caller sets its name and folder
        /// facet. A name clash comes back as an ApiException, which IsConflict can recognize.
        /// </summary>
        public static async Task<DriveItem?> CreateChildFolderAsync(
            GraphServiceClient client,
            string driveId,
            string parentFolderId,
            DriveItem folder)
        {
            var effectiveId = string.Equals(parentFolderId, "root", StringComparison.OrdinalIgnoreCase)
                ? "root"
                : parentFolderId;

            return await client.Drives[driveId].Items[effectiveId].Children.PostAsync(folder, requestConfiguration: null);
        }

        /// <summary>
        /// Produces a root-relative path with backslashes and no leading or trailing separators.
        /// For example, "/drives/x/root:/A/B/" becomes "/A/B/", then "A/B/", then "A\B\", and
        /// finally "A\B".
        /// </summary>
        public static string NormalizeOneDriveRelativePath(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return string.Empty;
            }

            var normalized = path.Trim();

            // "/drive/root:" for /me/drive requests, "/drives/{id}/root:" for requests by drive id.
            var rootMarker = normalized.IndexOf("/root:", StringComparison.OrdinalIgnoreCase);
            // The prefix is cut only when the path starts with "/drive", which covers both
            // "/drive" and "/drives"; the first "/root:" found marks the end of the prefix. Other
            // paths keep any "/root:" text.
            if (normalized.StartsWith("/drive", StringComparison.OrdinalIgnoreCase) && rootMarker >= 0)
            {
                normalized = normalized.Substring(rootMarker + "/root:".Length);
            }

            normalized = normalized.TrimStart('/');
            normalized = normalized.Replace('/', '\\');
            // Trims backslashes left at either end, including any that were in the input before
            // the slash conversion.
            normalized = normalized.Trim('\\');

            return normalized;
        }

        /// <summary>
        /// Accepts either separator and treats null as empty, so "A//B\ C " yields "A", "B" and
        /// "C".
        /// </summary>
        public static IEnumerable<string> SplitPathSegments(string relativePath)
        {
            return (relativePath ?? string.Empty)
                .Replace('/', '\\')
                .Split('\\', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                .Where(segment => !string.IsNullOrWhiteSpace(segment));
        }

        /// <summary>
        /// Joins with a backslash to match NormalizeOneDriveRelativePath. A blank parent returns
        /// the child, or "" if the child is null, and a blank child returns the parent unchanged.
        /// </summary>
        public static string CombineRelativePath(string parentRelativePath, string childName)
        {
            if (string.IsNullOrWhiteSpace(parentRelativePath))
            {
                return childName ?? string.Empty;
            }

            if (string.IsNullOrWhiteSpace(childName))
            {
                return parentRelativePath;
            }

            return parentRelativePath + "\\" + childName;
        }

        /// <summary>
        /// Matches a 404 status or message text without regard to case, so any message containing
        /// "not found" counts even when the status differs.
        /// </summary>
        public static bool IsNotFound(ApiException ex)
        {
            return ex.ResponseStatusCode == 404 ||
                   ex.Message.Contains("itemNotFound", StringComparison.OrdinalIgnoreCase) ||
                   ex.Message.Contains("not found", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Treats 403, or a message mentioning accessDenied, forbidden or access denied in any
        /// casing, as access denied.
        /// </summary>
        public static bool IsAccessDenied(ApiException ex)
        {
            return ex.ResponseStatusCode == 403 ||
                   ex.Message.Contains("accessDenied", StringComparison.OrdinalIgnoreCase) ||
                   ex.Message.Contains("forbidden", StringComparison.OrdinalIgnoreCase) ||
                   ex.Message.Contains("access denied", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// A 409 status counts, and so does any message containing "conflict", even inside a longer
        /// word.
        /// </summary>
        public static bool IsConflict(ApiException ex)
        {
            return ex.ResponseStatusCode == 409 ||
                   ex.Message.Contains("nameAlreadyExists", StringComparison.OrdinalIgnoreCase) ||
                   ex.Message.Contains("already exists", StringComparison.OrdinalIgnoreCase) ||
                   ex.Message.Contains("conflict", StringComparison.OrdinalIgnoreCase);
        }
    }
}
