/*
 * Walks a source tree depth-first with an explicit stack and streams each file through a 1 MiB
 * buffer, reporting progress per chunk. It returns a result listing each staged file, with a path
 * prefixed by the destination folder's own name, alongside the sources that failed. A directory
 * that cannot be created or listed is recorded as one failure and its whole subtree is skipped.
 * Single files go through the same core copy routine.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

namespace ElbeVex.Service
{
    /// <summary>
    /// Copies backup sources (live paths, VSS snapshot paths or UNC shares) into the staging area,
    /// and staged data to local destinations. A directory copy collects per-file failures instead
    /// of stopping at the first one; cancellation always throws.
    /// </summary>
    public class StagingService
    {
        /// <summary>
        /// This size is used both as the FileStream buffer size and as the read buffer.
        /// </summary>
        private const int CopyBufferSize = 1024 * 1024;

        private readonly ILogger<StagingService> _logger;

        public StagingService(ILogger<StagingService> logger)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
        }

        /// <summary>Creates a directory symbolic link, e.g. to a VSS device path handed over by the App.</summary>
        public void CreateVssSymbolicLink(string linkPath, string targetPath)
        {
            // Exceptions, such as the link path already existing, propagate to the caller
            // unlogged.
            Directory.CreateSymbolicLink(linkPath, targetPath);
            _logger.LogInformation("VSS symbolic link created: {LinkPath} -> {TargetPath}", linkPath, targetPath);
        }

        internal async Task<StagingCopyResult> CopyDirectoryAsync(
            string sourceDirectory,
            string destinationDirectory,
            FileTransferProgressAggregator? progress,
            CancellationToken cancellationToken)
        {
            var result = new StagingCopyResult();
            // Trailing separators are trimmed so the last segment is found. For example,
            // "D:\Staging\run1\Docs\" gives "Docs", and a staged file then reads "Docs\sub\a.txt".
            var rootName = Path.GetFileName(destinationDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));
            var pending = new Stack<string>();
            // An explicit stack avoids recursion depth limits on deep trees; the traversal order
            // follows the stack, not the alphabet.
            pending.Push(sourceDirectory);

            while (pending.Count > 0)
            {
                cancellationToken.ThrowIfCancellationRequested();
                var directory = pending.Pop();
                // The root itself gives an empty relative path, so Path.Combine returns the
                // destination directory unchanged.
                var relativeDirectory = GetRelativePath(sourceDirectory, directory);

                string[] files;
                string[] subdirectories;
                try
                {
                    Directory.CreateDirectory(Path.Combine(destinationDirectory, relativeDirectory));
                    files = Directory.GetFiles(directory);
                    subdirectories = Directory.GetDirectories(directory);
                }
                catch (Exception ex)
                {
                    // Subdirectories of a directory that fails here are never pushed, so its
                    // subtree is skipped silently apart from this one entry.
                    result.FailedFiles.Add(new StagingFailedFile(directory, ex.Message));
                    continue;
                }

                foreach (var subdirectory in subdirectories)
                {
                    // Junctions and directory links (e.g. legacy profile folders) would loop or leave the source.
                    if (IsReparsePoint(subdirectory))
                    {
                        _logger.LogInformation("Skipping linked folder during copy: {Path}", subdirectory);
                        continue;
                    }

                    pending.Push(subdirectory);
                }

                foreach (var file in files)
                {
                    // Cancellation is checked before each file as well as inside the copy loop.
                    cancellationToken.ThrowIfCancellationRequested();
                    var relativePath = GetRelativePath(sourceDirectory, file);
                    try
                    {
                        var size = await CopyFileCoreAsync(file, Path.Combine(destinationDirectory, relativePath), progress, cancellationToken);
                        result.SuccessfulFiles.Add(new StagedFile(Path.Combine(rootName, relativePath), size));
                    }
                    catch (OperationCanceledException)
                    {
                        throw;
                    }
                    catch (Exception ex)
                    {
                        result.FailedFiles.Add(new StagingFailedFile(file, ex.Message));
                    }
                }
            }

            return result;
        }

        internal async Task CopyFileAsync(
            string sourceFile,
            string destinationFile,
            FileTransferProgressAggregator? progress,
            CancellationToken cancellationToken)
        {
            await CopyFileCoreAsync(sourceFile, destinationFile, progress, cancellationToken);
        }

        private static async Task<long> CopyFileCoreAsync(
            string sourceFile,
            string destinationFile,
            FileTransferProgressAggregator? progress,
            CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();
            var sourceInfo = new FileInfo(sourceFile);
            // The length is read before opening, and the file may grow while it is copied. The
            // reports below therefore use the larger of the two values: expected 100 and copied
            // 150 reports a total of 150, so progress never passes 100%.
            var expectedBytes = sourceInfo.Length;
            long copiedBytes = 0;

            try
            {
                // FileShare.ReadWrite | Delete lets the copy read live files that other processes
                // hold open for writing or deletion.
                await using (var input = new FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete, CopyBufferSize, FileOptions.Asynchronous | FileOptions.SequentialScan))
                await using (var output = new FileStream(destinationFile, FileMode.Create, FileAccess.Write, FileShare.None, CopyBufferSize, FileOptions.Asynchronous))
                {
                    var buffer = new byte[CopyBufferSize];
                    // The initial zero report announces the file; an empty file gets only this
                    // report.
                    progress?.Report(sourceFile, 0, expectedBytes);
                    int read;
                    while ((read = await input.ReadAsync(buffer, cancellationToken)) > 0)
                    {
                        await output.WriteAsync(buffer.AsMemory(0, read), cancellationToken);
                        copiedBytes += read;
                        progress?.Report(sourceFile, copiedBytes, Math.Max(expectedBytes, copiedBytes));
                    }
                }

                // Set after both streams are disposed, so the final flush of the output cannot
                // overwrite the copied timestamp.
                File.SetLastWriteTimeUtc(destinationFile, sourceInfo.LastWriteTimeUtc);
                return copiedBytes;
            }
            catch
            {
                // Any failure, cancellation included, removes the partial destination before
                // rethrowing.
                TryDeleteFile(destinationFile);
                throw;
            }
        }

        /// <summary>
        /// For example, root "C:\Data" and path "C:\Data\a\b.txt" give "a\b.txt". Callers only pass
        /// paths enumerated below the root, so the prefix is always the root.
        /// </summary>
        private static string GetRelativePath(string root, string path)
        {
            // Plain prefix removal also works for VSS device paths (\\?\GLOBALROOT\Device\...).
            return path.Length <= root.Length
                ? string.Empty
                : path.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
        }

        private static bool IsReparsePoint(string path)
        {
            try
            {
                return (File.GetAttributes(path) & FileAttributes.ReparsePoint) != 0;
            }
            catch
            {
                return false;
            }
        }

        private static void TryDeleteFile(string path)
        {
            try
            {
                if (File.Exists(path))
                    File.Delete(path);
            }
            catch
            {
                // A partial file is removed with the staging folder later.
            }
        }
    }

    public sealed class StagingCopyResult
    {
        /// <summary>
        /// SuccessfulFiles hold rootName-prefixed relative paths, while FailedFiles hold source
        /// paths, which may be files or whole directories.
        /// </summary>
        public List<StagedFile> SuccessfulFiles { get; } = new();
        public List<StagingFailedFile> FailedFiles { get; } = new();
    }

    public sealed record StagedFile(string RelativePath, long Size);

    public sealed record StagingFailedFile(string SourcePath, string ErrorMessage);
}
