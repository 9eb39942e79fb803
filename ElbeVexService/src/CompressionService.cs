/*
 * Builds ZIP archives from a directory tree and extracts them again, using SharpZipLib on a
 * thread-pool task. Creation validates inputs, creates the destination folder and deletes any
 * existing archive. It sums file sizes to choose ZIP64 and drive progress, then streams each file
 * into its own entry through a shared buffer, checking the cancellation token between chunks, and
 * removes the partial archive on any failure. Extraction opens the archive, applies an optional
 * password, and writes each entry only after confirming its resolved path stays inside the
 * destination. Static helpers supply the chunked copy, containment check, progress math and
 * cleanup.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.Zip;
using ElbeVex.Core;

namespace ElbeVex.Service;

public class CompressionService
{
    private const int CompressionLevel = 7; // 0-9 scale, 9 is highest compression
    /// <summary>
    /// One buffer of this size is allocated per call and reused for every file.
    /// </summary>
    private const int CopyBufferSize = 256 * 1024;
    /// <summary>
    /// 4 GiB. At or above it, in total or for any single file, entries are written with ZIP64
    /// extensions.
    /// </summary>
    private const long Zip64ThresholdBytes = 4L * 1024L * 1024L * 1024L;

    /// <summary>
    /// Creates a ZIP archive from a directory, failing fast on invalid input.
    /// </summary>
    internal async Task CreateZipFromDirectoryAsync(string sourceDirectory, string destinationZipFile, bool enableEncryption = false, string? archivePassword = null, IProgress<CompressionProgressSnapshot>? progress = null, CancellationToken cancellationToken = default)
    {
        if (string.IsNullOrWhiteSpace(sourceDirectory))
        {
            throw new ArgumentException("Source directory cannot be null or empty.", nameof(sourceDirectory));
        }

        if (!Directory.Exists(sourceDirectory))
        {
            throw new DirectoryNotFoundException("Source directory not found: " + sourceDirectory);
        }

        if (string.IsNullOrWhiteSpace(destinationZipFile))
        {
            throw new ArgumentException("Destination ZIP file path cannot be null or empty.", nameof(destinationZipFile));
        }

        if (enableEncryption && string.IsNullOrWhiteSpace(archivePassword))
        {
            throw new ArgumentException("Archive password is required when encryption is enabled.", nameof(archivePassword));
        }

        // Checked before any filesystem change, so a call that is already cancelled leaves the
        // destination untouched.
        cancellationToken.ThrowIfCancellationRequested();

        string? destinationDirectory = Path.GetDirectoryName(destinationZipFile);
        if (!string.IsNullOrWhiteSpace(destinationDirectory) && !Directory.Exists(destinationDirectory))
        {
            Directory.CreateDirectory(destinationDirectory);
        }

        try
        {
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();

                // An existing archive is deleted rather than appended to, so the result holds only
                // this run's files.
                if (File.Exists(destinationZipFile))
                {
                    File.Delete(destinationZipFile);
                }

                // Only files are listed, so empty subdirectories produce no entries.
                string[] filesToArchive = Directory.GetFiles(sourceDirectory, "*", SearchOption.AllDirectories);
                // Sizes are read once up front; this total feeds both the ZIP64 decision and every
                // progress snapshot.
                long totalBytes = filesToArchive.Sum(path => new FileInfo(path).Length);
                long processedBytes = 0;
                Stopwatch stopwatch = Stopwatch.StartNew();

                using FileStream zipFileStream = File.Create(destinationZipFile);
                using var zipStream = new ZipOutputStream(zipFileStream);
                zipStream.SetLevel(CompressionLevel);

                if (enableEncryption)
                {
                    zipStream.Password = archivePassword;
                }

                // ZIP64 is switched on for a total of 4 GiB or more, more than 65,535 files, or
                // any single file of 4 GiB or more; otherwise it is forced off.
                bool useZip64 = totalBytes >= Zip64ThresholdBytes
                    || filesToArchive.Length > 65535
                    || filesToArchive.Any(file => new FileInfo(file).Length >= Zip64ThresholdBytes);
                zipStream.UseZip64 = useZip64 ? UseZip64.On : UseZip64.Off;

                var buffer = new byte[CopyBufferSize];

                foreach (string filePath in filesToArchive)
                {
                    cancellationToken.ThrowIfCancellationRequested();

                    string relativePath = GetRelativeEntryName(sourceDirectory, filePath);
                    var fileInfo = new FileInfo(filePath);

                    // Entry names are relative paths with forward slashes, and the declared size
                    // and modified time come from the file on disk.
                    var entry = new ZipEntry(relativePath)
                    {
                        DateTime = fileInfo.LastWriteTime,
                        Size = fileInfo.Length
                    };

                    if (enableEncryption)
                    {
                        // With encryption, each entry uses 256-bit AES keyed from the stream's
                        // password.
                        entry.AESKeySize = 256;
                    }

                    zipStream.PutNextEntry(entry);
                    // A snapshot is sent as each entry starts, so a zero-byte file still appears
                    // as the current item.
                    progress?.Report(CreateCompressionProgressSnapshot(processedBytes, totalBytes, Path.GetFileName(filePath), stopwatch));

                    try
                    {
                        using FileStream inputStream = File.OpenRead(filePath);
                        CopyStreamWithCancellation(inputStream, zipStream, buffer, cancellationToken, bytesWritten =>
                        {
                            // processedBytes counts uncompressed input bytes, matching how
                            // totalBytes was summed. The closure runs on this same task thread.
                            processedBytes += bytesWritten;
                            progress?.Report(CreateCompressionProgressSnapshot(processedBytes, totalBytes, Path.GetFileName(filePath), stopwatch));
                        });
                    }
                    finally
                    {
                        // The entry is closed even when the copy throws. On a half-written entry
                        // that close can itself throw, which the catch below accounts for.
                        zipStream.CloseEntry();
                    }
                }

                cancellationToken.ThrowIfCancellationRequested();
                zipStream.IsStreamOwner = true;
                // Finish writes the archive's closing directory; with IsStreamOwner set, disposing
                // zipStream then also closes the file stream.
                zipStream.Finish();
            }, cancellationToken);
        }
        catch
        {
            // Any failure, cancellation included, removes the incomplete archive before the
            // exception propagates.
            TryDeletePartialZip(destinationZipFile);
            // Closing the half-written entry throws a ZipException that would hide the cancellation.
            cancellationToken.ThrowIfCancellationRequested();
            throw;
        }
    }

    /// <summary>
    /// Extracts every entry to the destination, creating folders as needed and overwriting existing
    /// files; a password is applied only when it is non-blank. An entry whose path resolves outside
    /// the destination aborts the whole extraction with InvalidOperationException and leaves
    /// entries already written in place. No cancellation is observed.
    /// </summary>
    public async Task ExtractZipArchiveAsync(string archivePath, string destinationDirectory, string? archivePassword = null)
    {
        if (string.IsNullOrWhiteSpace(archivePath))
        {
            throw new ArgumentException("Archive path cannot be null or empty.", nameof(archivePath));
        }

        if (!File.Exists(archivePath))
        {
            throw new FileNotFoundException("Archive file not found.", archivePath);
        }

        if (string.IsNullOrWhiteSpace(destinationDirectory))
        {
            throw new ArgumentException("Destination directory cannot be null or empty.", nameof(destinationDirectory));
        }

        await Task.Run(() =>
        {
            Directory.CreateDirectory(destinationDirectory);
            string fullDestinationDirectory = Path.GetFullPath(destinationDirectory);

            var buffer = new byte[CopyBufferSize];

            using FileStream fileStream = File.OpenRead(archivePath);
            using var zipFile = new ZipFile(fileStream);

            if (!string.IsNullOrWhiteSpace(archivePassword))
            {
                zipFile.Password = archivePassword;
            }

            foreach (ZipEntry entry in zipFile)
            {
                if (entry is null || string.IsNullOrWhiteSpace(entry.Name))
                {
                    continue;
                }

                // Entry names use forward slashes. Converting them and resolving the full path
                // collapses any ../ segments before the containment check. Example: ../evil.txt
                // under /out resolves to /evil.txt and is rejected.
                string normalizedEntryPath = entry.Name.Replace('/', Path.DirectorySeparatorChar);
                string fullDestinationPath = Path.GetFullPath(Path.Combine(fullDestinationDirectory, normalizedEntryPath));

                if (!IsPathWithinRoot(fullDestinationPath, fullDestinationDirectory))
                {
                    throw new InvalidOperationException("Unsafe archive entry path detected: " + entry.Name);
                }

                if (entry.IsDirectory)
                {
                    Directory.CreateDirectory(fullDestinationPath);
                    continue;
                }

                string? destinationDir = Path.GetDirectoryName(fullDestinationPath);
                if (!string.IsNullOrWhiteSpace(destinationDir))
                {
                    Directory.CreateDirectory(destinationDir);
                }

                using Stream entryStream = zipFile.GetInputStream(entry);
                using FileStream outputStream = File.Create(fullDestinationPath);
                StreamUtils.Copy(entryStream, outputStream, buffer);
                // The file is closed before its timestamp is set so the write handle is released
                // first; the using declaration then disposes an already closed stream.
                outputStream.Close();

                try
                {
                    File.SetLastWriteTime(fullDestinationPath, entry.DateTime);
                }
                catch
                {
                    // Preserve extracted bytes even if timestamp assignment fails.
                }
            }
        });
    }

    /// <summary>
    /// A candidate is inside the root when it equals the root or starts with the root plus a
    /// separator, compared case-insensitively. The added separator stops prefix matches: with root
    /// C:\out, C:\out2\a.txt is rejected although it starts with C:\out.
    /// </summary>
    private static bool IsPathWithinRoot(string candidatePath, string rootPath)
    {
        string normalizedRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(rootPath));
        string normalizedCandidate = Path.GetFullPath(candidatePath);

        return normalizedCandidate.StartsWith(normalizedRoot + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
            || string.Equals(normalizedCandidate, normalizedRoot, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Copies in buffer-sized chunks until Read returns 0, checking cancellation before each read
    /// and after each write, and passes each chunk's byte count to the callback.
    /// </summary>
    private static void CopyStreamWithCancellation(Stream input, Stream output, byte[] buffer, CancellationToken cancellationToken, Action<int>? onBytesCopied = null)
    {
        while (true)
        {
            cancellationToken.ThrowIfCancellationRequested();

            int bytesRead = input.Read(buffer, 0, buffer.Length);
            if (bytesRead <= 0)
            {
                break;
            }

            output.Write(buffer, 0, bytesRead);
            onBytesCopied?.Invoke(bytesRead);

            cancellationToken.ThrowIfCancellationRequested();
        }
    }

    /// <summary>
    /// Rate is processed bytes over whole-run elapsed time, floored at 1 ms. The ETA is null when
    /// the total is zero, when work has reached the total, or when nothing has been processed.
    /// Example: 50,000,000 of 200,000,000 bytes after 5 s gives 10,000,000 B/s and an ETA of 15 s.
    /// </summary>
    private static CompressionProgressSnapshot CreateCompressionProgressSnapshot(long processedBytes, long totalBytes, string currentItem, Stopwatch stopwatch)
    {
        double elapsedSeconds = Math.Max(0.001, stopwatch.Elapsed.TotalSeconds);
        double throughputBytesPerSecond = processedBytes <= 0 ? 0 : processedBytes / elapsedSeconds;
        double? estimatedSecondsRemaining = null;
        if (totalBytes > 0 && processedBytes < totalBytes && throughputBytesPerSecond > 0)
        {
            long remainingBytes = Math.Max(0L, totalBytes - processedBytes);
            estimatedSecondsRemaining = remainingBytes / throughputBytesPerSecond;
        }

        return new CompressionProgressSnapshot(processedBytes, totalBytes, currentItem, throughputBytesPerSecond, estimatedSecondsRemaining);
    }

    /// <summary>
    /// Swallows every exception, so cleanup never replaces the error being rethrown.
    /// </summary>
    private static void TryDeletePartialZip(string destinationZipFile)
    {
        try
        {
            if (File.Exists(destinationZipFile))
            {
                File.Delete(destinationZipFile);
            }
        }
        catch
        {
            // Best effort cleanup only.
        }
    }

    /// <summary>
    /// Backslashes become forward slashes so entry names use the ZIP separator.
    /// </summary>
    private string GetRelativeEntryName(string rootDirectory, string fullPath)
    {
        return Path.GetRelativePath(rootDirectory, fullPath).Replace('\\', '/');
    }

    /// <summary>
    /// Returns 0 for a missing file, so a missing file and an empty one look the same to callers.
    /// </summary>
    public long GetFileSize(string filePath)
    {
        return File.Exists(filePath) ? new FileInfo(filePath).Length : 0L;
    }
}
