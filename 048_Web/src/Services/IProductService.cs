using System.Collections.Generic;
using Web.Models;

namespace Web.Services
{
    public interface IProductService
    {
        List<Product> GetProducts();
    }
}
