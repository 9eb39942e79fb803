/*
 * Runs an asynchronous operation up to three times, waiting 2 seconds after the first failure and
 * 4 seconds after the second. Cancellation exceptions pass straight through and are never retried.
 * The generic and non-generic overloads share the same loop, and the only difference is that one
 * returns the operation's result. The cloud variants run that same retry loop and turn any final
 * non-cancellation failure into a CloudStorageException. The optional onRetry callback and the
 * debug log fire only between attempts, never after the last one.
 */
using System;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ElbeVex.Core;

namespace ElbeVex.Service;

/// <summary>
/// Executes cloud transfers with bounded retry and a delay that grows linearly with each attempt.
/// </summary>
public class TransferRetryPolicy
{
    private readonly ILogger<TransferRetryPolicy> _logger;
    /// <summary>
    /// Total attempts, including the first call, so an operation runs at most 3 times with 2 waits
    /// between them.
    /// </summary>
    private const int MaxAttempts = 3;
    /// <summary>
    /// Base delay, multiplied by the number of the attempt that just failed.
    /// </summary>
    private const int InitialRetryDelayMs = 2000;

    public TransferRetryPolicy(ILogger<TransferRetryPolicy> logger)
    {
        _logger = logger ?? throw new ArgumentNullException(nameof(logger));
    }

    public async Task ExecuteAsync(Func<Task> operation, CancellationToken cancellationToken, string? operationName = null, Action<Exception, int, int>? onRetry = null)
    {
        if (operation == null) throw new ArgumentNullException(nameof(operation));

        Exception? lastError = null;

        for (var attempt = 1; attempt <= MaxAttempts; attempt++)
        {
            // Checked before every attempt, so a token cancelled during a delay or after a failure
            // stops the loop without calling the operation again.
            cancellationToken.ThrowIfCancellationRequested();

            try
            {
                await operation();
                return;
            }
            catch (OperationCanceledException)
            {
                // Cancellation from the operation is rethrown at once instead of being counted as
                // a failed attempt.
                throw;
            }
            catch (Exception ex)
            {
                lastError = ex;

                // On the last attempt the loop ends without calling onRetry or waiting, and falls
                // through to rethrow this exception.
                if (attempt >= MaxAttempts)
                    break;

                // Receives the exception, the 1-based number of the attempt that failed, and the
                // maximum, for example (ex, 1, 3) and then (ex, 2, 3).
                onRetry?.Invoke(ex, attempt, MaxAttempts);

                // Retry logging happens only when the caller supplies a non-blank name.
                if (!string.IsNullOrWhiteSpace(operationName))
                {
                    _logger.LogDebug(
                        ex,
                        "Retrying operation {OperationName}. Attempt {Attempt}/{MaxRetries}.",
                        operationName,
                        attempt,
                        MaxAttempts);
                }

                // Attempt 1 waits 2000 ms and attempt 2 waits 4000 ms. If the token is cancelled
                // during the wait, Task.Delay throws, and that exception leaves the method.
                await Task.Delay(InitialRetryDelayMs * attempt, cancellationToken);
            }
        }

        // The last attempt's exception is rethrown here. The fallback exception applies only if
        // the loop body never ran.
        throw lastError ?? new Exception(operationName ?? "Operation failed.");
    }

    public async Task<T> ExecuteAsync<T>(Func<Task<T>> operation, CancellationToken cancellationToken, string? operationName = null, Action<Exception, int, int>? onRetry = null)
    {
        if (operation == null) throw new ArgumentNullException(nameof(operation));

        Exception? lastError = null;

        for (var attempt = 1; attempt <= MaxAttempts; attempt++)
        {
            cancellationToken.ThrowIfCancellationRequested();

            try
            {
                // Same loop as the non-generic overload; the first successful attempt's result is
                // returned directly.
                return await operation();
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                lastError = ex;

                if (attempt >= MaxAttempts)
                    break;

                onRetry?.Invoke(ex, attempt, MaxAttempts);

                if (!string.IsNullOrWhiteSpace(operationName))
                {
                    _logger.LogDebug(
                        ex,
                        "Retrying operation {OperationName}. Attempt {Attempt}/{MaxRetries}.",
                        operationName,
                        attempt,
                        MaxAttempts);
                }

                await Task.Delay(InitialRetryDelayMs * attempt, cancellationToken);
            }
        }

        throw lastError ?? new Exception(operationName ?? "Operation failed.");
    }

    /// <summary>Execute a cloud operation and wrap exceptions as <see cref="CloudStorageException"/>.</summary>
    public async Task ExecuteCloudAsync(Func<Task> operation, CancellationToken cancellationToken, string operationName, Action<Exception, int, int>? onRetry = null)
    {
        try
        {
            await ExecuteAsync(operation, cancellationToken, operationName, onRetry);
        }
        catch (OperationCanceledException)
        {
            // Cancellation stays unwrapped, so callers can tell a cancelled transfer apart from a
            // storage failure.
            throw;
        }
        catch (Exception ex)
        {
            // This is the last attempt's error once all retries are used up, or the
            // ArgumentNullException for a null operation, converted by CloudStorageException.Wrap.
            throw CloudStorageException.Wrap(ex);
        }
    }

    /// <summary>Execute a cloud operation with a result and wrap exceptions as <see cref="CloudStorageException"/>.</summary>
    public async Task<T> ExecuteCloudAsync<T>(Func<Task<T>> operation, CancellationToken cancellationToken, string operationName, Action<Exception, int, int>? onRetry = null)
    {
        try
        {
            return await ExecuteAsync(operation, cancellationToken, operationName, onRetry);
        }
        catch (OperationCanceledException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw CloudStorageException.Wrap(ex);
        }
    }
}
