using System;
using System.Collections.Generic;
using System.Management;

namespace FenviRen.Providers
{
    /// <summary>
    /// A security product registered with the Windows Security Center.
    /// </summary>
    public class Product
    {
        public string Name { get; set; }
        public ProductStatus Status { get; set; }
        public string UpToDate { get; set; }
    }

    /// <summary>
    /// Reads the security products (AntivirusProduct, FirewallProduct, ...) from the Security Center's WMI namespace.
    /// </summary>
    public class ProductProvider
    {
        private const uint EnabledMask = 0x1000;
        private const uint OutOfDateMask = 0x10;

        public IEnumerable<Product> RetrieveProductStatus(string productClass)
        {
            var products = new List<Product>();
            try
            {
                var searcher = new ManagementObjectSearcher(new ManagementScope(@"root\SecurityCenter2"), new ObjectQuery("select * from " + productClass));
                foreach (ManagementObject mo in searcher.Get())
                {
                    uint state = Convert.ToUInt32(mo["productState"]);
                    products.Add(new Product
                    {
                        Name = Convert.ToString(mo["displayName"]),
                        Status = (state & EnabledMask) != 0 ? ProductStatus.Enabled : ProductStatus.Disabled,
                        UpToDate = ((state & OutOfDateMask) == 0).ToString()
                    });
                }
            }
            catch (ManagementException)
            {
                // no Security Center on this system
            }
            return products;
        }
    }
}
