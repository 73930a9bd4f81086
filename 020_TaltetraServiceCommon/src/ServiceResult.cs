/*
 * Carries an outcome as a success flag, a message and typed data.
 */
namespace Taltetra.Service.Common
{
    public class ServiceResult<T>
    {
        public bool Success;
        public string Message;
        public T Data;

        public ServiceResult()
        {
        }
    }
}
