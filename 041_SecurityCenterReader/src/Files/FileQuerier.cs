using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Product = SecurityCenterReader.Xml.Product;

namespace SecurityCenterReader.Files
{
    public class FileQuerier
    {
        private static string WuaDllFilePathSysnative = @"C:\Windows\Sysnative";
        private static string WuaDllFilePathSystem32 = @"C:\Windows\System32";
        private static string WuaDllFileName = @"wuaueng.dll";

        /// <summary>
        /// Gets the wua info.  If the file is in sysnative return that product, otherwise get file version and stuff from 
        /// C:\Windows\System32\wuaueng.dll.  Sysnative is there on 64-bit systems to grab 64-bit output from a 32-bit app.
        /// </summary>
        /// <returns></returns>
        public Product GetWuaInfo()
        {
            Product result = null;
            String wuaueng = String.Format(@"{0}\{1}", WuaDllFilePathSysnative, WuaDllFileName);
            if (!File.Exists(wuaueng))  // If C:\Windows\Sysnative\wuaueng.dll does not exist, then use C:\Windows\System32\wuaueng.dll; otherwise pick 
            {                           // up the 32-bit file by accident on a file system redirected machine.
                wuaueng = String.Format(@"{0}\{1}", WuaDllFilePathSystem32, WuaDllFileName);
                if (!File.Exists(wuaueng))  // If there is no wuaueng.dll, return a null result.
                {
                    return null;
                }
            }
            FileVersionInfo wuaVersion = FileVersionInfo.GetVersionInfo(wuaueng);
            if (wuaVersion != null)
            {
                Product product = new Product();
                product.PatchManagement = new Xml.PatchManagement();
                
                product.Names = new List<string>() { wuaVersion.FileDescription };
                product.VendorNames = new List<string>() { wuaVersion.CompanyName };
                product.GetInstallDir = new List<string>() { WuaDllFilePathSystem32 };
                product.Version = String.IsNullOrEmpty(wuaVersion.ProductVersion) ? String.Empty : String.Format("{0}.{1}.{2}.{3}",
                                                                                                                wuaVersion.ProductMajorPart,
                                                                                                                wuaVersion.ProductMinorPart,
                                                                                                                wuaVersion.ProductBuildPart,
                                                                                                                wuaVersion.ProductPrivatePart);

                result = product;
            }
            
            return result;
        }
    }
}
