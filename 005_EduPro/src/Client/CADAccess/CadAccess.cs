using System;
using System.Reflection;
using System.Runtime.InteropServices;
using log4net;

namespace Client.CADAccess
{
    public static class CadAccess
    {
        [DllImport("TaltetraSAS.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "DisableCAD")]
        public static extern int Disable(int i);

        [DllImport("TaltetraSAS.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "EnableCAD")]
        public static extern int Enable(int i);
    }
    
    public interface ICadAccessToggler
    {
        void AllowCad();
        void DisableCad();
    }
    
    public class CadAccessToggler : ICadAccessToggler
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private const int SuperSecretAccessCode = 467376;

        private readonly object _cadAccessLock = new object();
        
        public void AllowCad()
        {
            lock (_cadAccessLock)
            {
                try
                {
                    CadAccess.Enable(SuperSecretAccessCode);
                    CadAccess.Enable(SuperSecretAccessCode);
                    CadAccess.Enable(SuperSecretAccessCode);
                }
                catch (Exception e)
                {
                    Log.ErrorFormat("AllowCad: {0}", e);
                }
            }
        }

        public void DisableCad()
        {
            lock (_cadAccessLock)
            {
                try
                {
                    CadAccess.Disable(SuperSecretAccessCode);
                    CadAccess.Disable(SuperSecretAccessCode);
                    CadAccess.Disable(SuperSecretAccessCode);
                }
                catch (Exception e)
                {
                    Log.ErrorFormat("DisableCad: {0}", e);
                }
            }
        }
    }
}
