/*
 * Builds ServiceResult values with no argument checks; ServiceResultOps validates its inputs
 * before calling in.
 */
namespace Taltetra.Service.Common
{
    public static class ServiceResultBuilder
    {
        public static ServiceResult<T> CreateFailureResult<T>(string message, T data)
        {
            return new ServiceResult<T>
            {
                Success = false,
                Message = message,
                Data = data
            };
        }

        public static ServiceResult<T> CreateSuccessResult<T>(T data)
        {
            return new ServiceResult<T>
            {
                Success = true,
                Message = "",
                Data = data
            };
        }
    }
}
