/*
 * Chains ServiceResult values so that each step runs only after a success. Map and Bind call the
 * next function only when Success is true; otherwise they return a new failure that keeps the
 * message and has default data. Match and MatchAsync branch on the flag, and Try turns thrown
 * exceptions into failures. ServiceResultOps rejects null success data and null or empty failure
 * messages.
 */
using System;
using System.Threading.Tasks;

namespace Taltetra.Service.Common
{
    public static class ServiceResultExtensions
    {
        public static ServiceResult<TR> Map<T, TR>(this ServiceResult<T> result, Func<T, TR> map)
        {
            // A failed input whose message is null or empty makes Failure throw. A null value
            // returned by map makes Success throw.
            return result.Match(r => ServiceResultOps.Success(map(r)),
                () => ServiceResultOps.Failure<TR>(result.Message));
        }

        public static ServiceResult<TR> Bind<T, TR>(this ServiceResult<T> result, Func<T, ServiceResult<TR>> f)
        {
            return result.Match(f, () => ServiceResultOps.Failure<TR>(result.Message));
        }

        public static async Task<ServiceResult<TR>> BindAsync<T, TR>(
            this Task<ServiceResult<T>> result,
            Func<T, Task<ServiceResult<TR>>> f)
        {
            // Awaits the pending result, then hands it to the overload that takes a plain
            // ServiceResult.
            return await (await result).BindAsync(f);
        }

        public static async Task<ServiceResult<TR>> BindAsync<T, TR>(
            this ServiceResult<T> result,
            Func<T, Task<ServiceResult<TR>>> f)
        {
            return await result.MatchAsync(f, () => ServiceResultOps.Failure<TR>(result.Message));
        }


        public static TR Match<T, TR>(this ServiceResult<T> result, Func<T, TR> success, Func<TR> failure)
        {
            if (!result.Success)
                return failure();
            return success(result.Data);
        }

        public static async Task<TR> MatchAsync<T, TR>(
            this ServiceResult<T> result,
            Func<T, Task<TR>> success,
            Func<TR> failure)
        {
            if (result.Success)
                return await success(result.Data);
            return failure();
        }


        /// <summary>
        /// Failures returned by f pass through unchanged; only exceptions are converted, using
        /// their message.
        /// </summary>
        public static ServiceResult<T> Try<T>(Func<ServiceResult<T>> f)
        {
            try
            {
                return f();
            }
            catch (Exception e)
            {
                return ServiceResultOps.Failure<T>(e.Message);
            }
        }

        /// <summary>
        /// On failure, keeps the message and replaces the data with context. A success is returned
        /// as it is.
        /// </summary>
        public static ServiceResult<T> AddErrorContext<T>(this ServiceResult<T> result, T context)
        {
            if (!result.Success)
                return ServiceResultOps.Failure(result.Message, context);
            return result;
        }
    }


    public class ServiceResultOps
    {
        public static ServiceResult<T> Success<T>(T data)
        {
            // For non-nullable value types this check never fires.
            if (data == null)
                throw new ArgumentNullException(nameof(data));

            return ServiceResultBuilder.CreateSuccessResult(data);
        }

        public static ServiceResult<T> Failure<T>(string message)
        {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            if (message == "")
                throw new ArgumentException("Failure message cannot be empty", nameof(message));

            return new ServiceResult<T>
            {
                Success = false,
                Message = message
            };
        }

        public static ServiceResult<T> Failure<T>(string message, T data)
        {
            if (message == null)
                throw new ArgumentNullException(nameof(message));

            if (message == "")
                throw new ArgumentException("Failure message cannot be empty", nameof(message));

            return ServiceResultBuilder.CreateFailureResult(message, data);
        }
    }
}
