using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Product.Tests")]
