/*
 * Reports three product entries from the server's licence: the main product, multi-server
 * management and support, each with a licensed flag and an expiry date. The first two take their
 * flag from the licence object. Support counts as licensed by comparing its due date with today.
 */
using System;
using System.Collections.Generic;
using CyviVik;
using Web.Models;

namespace Web.Services
{
    public class ProductService : IProductService
    {
        /// <summary>
        /// Fetched once when the service is built; each GetProducts call then reads its current
        /// values from this licence object.
        /// </summary>
        private readonly ApplicationDataDLL.clsLicence2 _licence = TaltetraServerInstance.TaltetraServer.ApplicationData.Licence;

        public List<Product> GetProducts()
        {
            return new List<Product>
            {
                GenerateGarneRoProduct(),
                GenerateMsmProduct(),
                GenerateSupport()
            };
        }

        private Product GenerateGarneRoProduct()
        {
            var licenced = _licence.ValidLicence;
            var expiryDate = _licence.ExpirationDate;

            return new Product()
            {
                Name = "GarneRo",
                Licenced = licenced,
                ExpiryDate = expiryDate
            };
        }

        private Product GenerateMsmProduct()
        {
            var licenced = _licence.IsLicencedForMsm();
            var expiryDate = _licence.MsmExpirationDate;
            return new Product
            {
                Name = "Multi server management",
                Licenced = licenced,
                ExpiryDate = expiryDate
            };
        }

        private Product GenerateSupport()
        {
            // Compares calendar dates only, so support stays licensed for the whole due day by
            // local time and turns false on the following day.
            var licenced = _licence.SupportDueDate.Date >= DateTime.Now.Date;
            var expiryDate = _licence.SupportDueDate;
            return new Product
            {
                Name = "GarneRo Support",
                Licenced = licenced,
                ExpiryDate = expiryDate
            };
        }
    }
}
